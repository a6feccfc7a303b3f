' Holds the Access (Jet) SQL pieces used to export the person ledger, together with a few shared
' UI and logging helpers. Callers build a query in three steps. They start from the CS基本台帳 column
' list, add the CS fragments for each related area, then write FROM, one "(" for each join
' fragment's ")", the 市町村コード base and the matching IJ or LJ fragments. StrAll is a complete
' all-areas query, apart from the SELECT keyword. The remaining shared methods write an error log,
' show an error window, sanitise file and sheet names, flush pending WPF UI work and ask before
' overwriting a file.
Imports System.IO
Imports System.Text
Imports System.Windows

''' <summary>
''' Static holder with no instance state. Every field is a Shared string that is set once and
''' exposed through read-only properties. The private constructor prevents anyone from creating an
''' instance.
''' </summary>
Public Class DRTClass

    'SELECT文(CSV用)
    Shared _CS基本台帳 As String = _
    "[基本台帳２.名前ID] AS [名前ID], [基本台帳２.名前] AS [名前], [基本台帳２.名前読み] AS [名前読み], " & vbNewLine & _
    "[基本台帳２.市町村コード] AS [市町村コード], [基本台帳２.〒] AS [〒], [市町村コード.都道府県] & [市町村コード.郡市区町村] & " & _
    vbNewLine & _
    "[基本台帳２.町域M] & Switch([基本台帳２.町域S] Is Not NULL And [基本台帳２.番地] Is Not NULL, [基本台帳２.町域S] & '-', " & vbNewLine & _
    "[基本台帳２.町域S] Is Not NULL And [基本台帳２.番地] Is NULL, [基本台帳２.町域S]) & [基本台帳２.番地] AS [住所1], [基本台帳２.住所2M] & " & vbNewLine & _
    "[基本台帳２.住所2S] & [基本台帳２.住所3] AS [住所2], [基本台帳２.作成日] AS [作成日], [基本台帳２.更新日] AS [更新日], " & vbNewLine & _
    "[基本台帳２.性別] AS [性別], [基本台帳２.生年月日] AS [生年月日], [基本台帳２.年齢] AS [年齢], [基本台帳２.TEL] AS [TEL], " & vbNewLine & _
    "[基本台帳２.FAX] AS [FAX], [基本台帳２.携帯電話] AS [携帯電話], [基本台帳２.e-mail] AS [e_mail], [基本台帳２.職業] AS [職業], " & vbNewLine & _
    "[基本台帳２.つながり] AS [つながり], [基本台帳２.郵送禁止者] AS [郵送禁止者], [基本台帳２.家族フラグ] AS [家族フラグ], " & vbNewLine & _
    "[基本台帳２.家族名] AS [家族名], [基本台帳２.MapCode] AS [MapCode], [基本台帳２.基礎] AS [基礎], [基本台帳２.支部名] AS [支部名], " & vbNewLine & _
    "[基本台帳２.印刷禁止フラグ] AS [印刷禁止フラグ], [基本台帳２.備考] AS [基本台帳_備考]"

    ''' <summary>
    ''' Every CS fragment after the base list starts with ", ", so it can be appended directly after
    ''' CS基本台帳. Its columns refer to tables that only exist in the query once the matching IJ or LJ
    ''' fragment has been added to the FROM clause.
    ''' </summary>
    Shared _CS選対 As String = _
    ", [選対.選対ID] AS [選対ID], [選対.選挙ID] AS [選挙ID], [選挙名.選挙名] AS [選挙名], [選挙名.投票日] AS [投票日], " & vbNewLine & _
    "[選挙名.終了フラグ] AS [終了フラグ], [選挙名.印刷抑止] AS [印刷抑止], [選挙名.備考] AS [選挙名_備考], [選対.候補者ID] AS [候補者ID], [候補者.候補者名] AS [候補者名], " & vbNewLine & _
    "[候補者.備考] AS [候補者_備考], [選対.支持ID] AS [支持ID], [選対.支持内容詳細] AS [支持内容詳細], [選対.記号] AS [記号], [選対.対話詳細] AS [対話詳細], " & vbNewLine & _
    "[選対.支持数] AS [支持数], [選対.担当者] AS [担当者], [選対.対話区分] AS [対話区分], [選対.留守電] AS [留守電], [選対.選挙更新日] AS [選挙更新日], " & vbNewLine & _
    "[対話反応.説明] AS [対話反応_説明], [支持内容.支持内容] AS [支持内容], [支持内容.支持数フラグ] AS [支持数フラグ], [支持内容.説明] AS [支持内容_説明], " & vbNewLine & _
    "[支持内容.ならび順] AS [支持内容_ならび順], [対話区分.対話区分内容] AS [対話区分内容], [期間集計.選挙コード] AS [選挙コード], [期間集計.支持数] AS [期間集計_支持数], " & vbNewLine & _
    "[期間集計.増分] AS [増分], [期間集計.選挙更新日] AS [期間集計_更新日], [期間集計.市町村コード] AS [期間集計_市町村コード], [期間集計.町域M] AS [期間集計_町域M], " & vbNewLine & _
    "[期間集計.町域S] AS [期間集計_町域S], [期間集計.選挙ID] AS [期間集計_選挙ID], [期間集計.候補者ID] AS [期間集計_候補者ID], [期間集計.支部名] AS [期間集計_支部名], " & vbNewLine & _
    "[期間集計.基礎] AS [期間集計_基礎], [期間集計.担当者] AS [期間集計_担当者]"

    Shared _CS購読内容 As String = _
    ", [購読内容.購読区分] AS [購読区分], [購読内容.機関紙ID] AS [機関紙ID], [購読内容.部数] AS [部数], " & vbNewLine & _
    "[購読内容.購読期間] AS [購読期間], [購読内容.拡大者] AS [拡大者], [購読内容.中止理由] AS [中止理由], [購読内容.中止日] AS [中止日], [購読内容.集金者] AS [集金者], " & vbNewLine & _
    "[購読内容.配達者] AS [配達者], [購読内容.読者番号] AS [読者番号], [購読区分.購読区分内容] AS [購読区分内容], [紙誌.機関紙名] AS [機関紙名]"

    Shared _CS組織台帳 As String = _
    ", [組織台帳.組織台帳ID] AS [組織台帳ID], [組織台帳.組織ID] AS [組織ID], [組織台帳.役職] AS [役職], " & vbNewLine & _
    "[組織台帳.配布担当] AS [配布担当], [組織台帳.配布番号] AS [配布番号], [組織台帳.News] AS [News], [組織台帳.ビラ担当番号] AS [ビラ担当番号], " & vbNewLine & _
    "[組織台帳.ビラ枚数] AS [ビラ枚数], [組織台帳.ビラ範囲] AS [ビラ範囲], [組織台帳.備考] AS [組織台帳_備考], [組織.組織名] AS [組織名], [組織.ビラ名称] AS [ビラ名称], " & vbNewLine & _
    "[組織.ビラメッセージ] AS [ビラメッセージ], [組織.会計表示] AS [会計表示], [会計年度.年度] AS [年度], [会計年度.１月] AS [1月], [会計年度.２月] AS [2月], " & vbNewLine & _
    "[会計年度.３月] AS [3月], [会計年度.４月] AS [4月], [会計年度.５月] AS [5月], [会計年度.６月] AS [6月], [会計年度.７月] AS [7月], [会計年度.８月] AS [8月], " & vbNewLine & _
    "[会計年度.９月] AS [9月], [会計年度.１０月] AS [10月], [会計年度.１１月] AS [11月], [会計年度.１２月] AS [12月], [会計年度.備考] AS [会計年度_備考]"

    Shared _CS世帯 As String = _
    ", [世帯.順位] AS [順位], [世帯.世帯代表者] AS [世帯代表者], [世帯.連名フラグ] AS [連名フラグ], " & vbNewLine & _
    "[続柄.続柄] AS [続柄], [続柄.ならび順] AS [続柄_ならび順]"

    Shared _CS宣伝 As String = _
    ", [宣伝.ポスター種類] AS [ポスター種類], [宣伝.ポスター枚数] AS [ポスター枚数], [宣伝.貼出日時] AS [貼出日時], " & vbNewLine & _
    "[宣伝.掲示板] AS [掲示板], [宣伝.掲示日時] AS [掲示日時], [宣伝.ハンドマイク] AS [ハンドマイク], [宣伝.宣伝日時] AS [宣伝日時], [宣伝.小集会] AS [小集会], " & vbNewLine & _
    "[宣伝.実行日時] AS [実行日時], [宣伝.参加人数] AS 参加人数, [宣伝.備考] AS [宣伝_備考]"

    Shared _CS会社 As String = _
    ", [会社インデックス.会社名] AS [会社名], [会社インデックス.会社〒] AS [会社〒], " & vbNewLine & _
    "[会社インデックス.会社住所１] AS [会社住所1], [会社インデックス.会社住所２] AS [会社住所2], [会社インデックス.会社ＴＥＬ] AS [会社TEL], " & vbNewLine & _
    "[会社インデックス.内線] AS [内線], [会社インデックス.部] AS [部], [会社インデックス.部着順] AS [部着順], [会社インデックス.課] AS [課], " & vbNewLine & _
    "[会社インデックス.課着順] AS [課着順], [会社インデックス.係] AS [係], [会社インデックス.係着順] AS [係着順], [会社インデックス.備考] AS [会社インデックス_備考]"

    Shared _CS日常活動 As String = _
    ", [日常活動.要求内容] AS [要求内容], [日常活動.要求日付] AS [要求日付], [日常活動.要求担当] AS [要求担当], " & vbNewLine & _
    "[日常活動.生活相談] AS [生活相談], [日常活動.相談日付] AS [相談日付], [日常活動.相談担当] AS [相談担当], [日常活動.備考] AS [日常活動_備考]"

    Shared _CS選択マーク As String = _
    ", [選択マーク.選択マーク1] AS [選択マーク1], [選択マーク.選択マーク2] AS [選択マーク2], " & vbNewLine & _
    "[選択マーク.選択マーク3] AS [選択マーク3], [選択マーク.選択マーク4] AS [選択マーク4], [選択マーク.選択マーク5] AS [選択マーク5]"

    ''' <summary>
    ''' Unlike the other fragments, this list has no leading comma and must be used on its own. It
    ''' reads 会社インデックス columns, so the FROM clause also needs LJ会社. The Switch in its 住所1 is the
    ''' same one used by CS基本台帳 and StrAll. With 町域S "3丁目" and 番地 "5" it gives "3丁目-5". With 番地 null
    ''' it gives just "3丁目". With 町域S null, Switch yields Null and Jet's &amp; treats that as empty
    ''' text, so 番地 follows 町域M directly.
    ''' </summary>
    Shared _CS筆まめ As String = _
    "[基本台帳２.名前読み] AS [ﾌﾘｶﾞﾅ], [基本台帳２.名前] AS [氏名], [基本台帳２.性別] AS [性別], " & vbNewLine & _
    "[基本台帳２.生年月日] AS [誕生日], [基本台帳２.〒] AS [〒], [市町村コード.都道府県] & [市町村コード.郡市区町村] & [基本台帳２.町域M] & " & vbNewLine & _
    "Switch([基本台帳２.町域S] Is Not NULL And [基本台帳２.番地] Is Not NULL, [基本台帳２.町域S] & '-', [基本台帳２.町域S] Is Not NULL And [基本台帳２.番地] Is NULL, " & vbNewLine & _
    "[基本台帳２.町域S]) & [基本台帳２.番地] AS [住所1], [基本台帳２.住所2M] & [基本台帳２.住所2S] & [基本台帳２.住所3] AS [住所2], [基本台帳２.TEL] AS [TEL], " & vbNewLine & _
    "[基本台帳２.FAX] AS [FAX], [基本台帳２.携帯電話] AS [携帯電話], [基本台帳２.e-mail] AS [e-mail], [会社インデックス.会社名] AS [会社名], " & vbNewLine & _
    "[会社インデックス.会社〒] AS [〒(会社)], [会社インデックス.会社住所１] AS [住所１(会社)], [会社インデックス.会社住所２] AS [住所２(会社)], " & vbNewLine & _
    "[会社インデックス.会社ＴＥＬ] AS [TEL(会社)], [会社インデックス.内線] AS [内線(会社)], [基本台帳２.備考] AS [備考１], [会社インデックス.備考] AS [備考２]"

    'JOIN文(CSV用)
    Shared _IJ市町村コード As String = "基本台帳２ INNER JOIN 市町村コード ON 基本台帳２.市町村コード = 市町村コード.コード "
    ''' <summary>
    ''' Each join in a fragment begins with ")", which closes one of the "(" the caller opened
    ''' before the base table. This one has seven joins, so it needs seven. The INNER JOIN on 選対
    ''' drops people without any 選対 row. The later LEFT JOINs keep 選対 rows whose lookup rows are
    ''' missing, with nulls in their columns.
    ''' </summary>
    Shared _IJ選対 As String = ") INNER JOIN 選対 ON 選対.名前ID = 基本台帳２.名前ID) LEFT JOIN 対話反応 ON 選対.記号 = 対話反応.記号) " & _
                    "LEFT JOIN 支持内容 ON 選対.支持ID = 支持内容.支持ID) LEFT JOIN 候補者 ON 選対.候補者ID = 候補者.候補者ID) " & _
                    "LEFT JOIN 対話区分 ON 選対.対話区分 = 対話区分.対話区分) LEFT JOIN 選挙名 ON 選対.選挙ID = 選挙名.選挙ID)" & _
                    "LEFT JOIN 期間集計 ON 選対.選対ID = 期間集計.選対ID"
    ''' <summary>
    ''' Same seven joins as IJ選対, except that 選対 itself is a LEFT JOIN, so people with no 選対 row
    ''' still appear, with every 選対-side column null.
    ''' </summary>
    Shared _LJ選対 As String = ") LEFT JOIN 選対 ON 選対.名前ID = 基本台帳２.名前ID) LEFT JOIN 対話反応 ON 選対.記号 = 対話反応.記号) " & _
                    "LEFT JOIN 支持内容 ON 選対.支持ID = 支持内容.支持ID) LEFT JOIN 候補者 ON 選対.候補者ID = 候補者.候補者ID) " & _
                    "LEFT JOIN 対話区分 ON 選対.対話区分 = 対話区分.対話区分) LEFT JOIN 選挙名 ON 選対.選挙ID = 選挙名.選挙ID)" & _
                    "LEFT JOIN 期間集計 ON 選対.選対ID = 期間集計.選対ID"
    ''' <summary>
    ''' Uses Jet's bracketed subquery form "[SELECT ...]. As name", aliased back to the table name
    ''' so that the column references in CS購読内容 still resolve. Three joins means three ")" to match.
    ''' The inner join keeps only people who have at least one 購読内容 row.
    ''' </summary>
    Shared _IJ購読内容 As String = ") INNER JOIN [SELECT * FROM 購読内容]. As 購読内容 ON 基本台帳２.名前ID = 購読内容.名前ID) " & _
                    "LEFT JOIN 購読区分 ON 購読内容.購読区分 = 購読区分.購読区分) LEFT JOIN [SELECT * FROM 紙誌]. As 紙誌 ON 購読内容.機関紙ID = 紙誌.機関紙ID"
    ''' <summary>
    ''' LEFT JOIN variant of IJ購読内容, with the same three closing parentheses. People without any
    ''' subscription row keep one row with null subscription columns.
    ''' </summary>
    Shared _LJ購読内容 As String = ") LEFT JOIN [SELECT * FROM 購読内容]. As 購読内容 ON 基本台帳２.名前ID = 購読内容.名前ID) " & _
                    "LEFT JOIN 購読区分 ON 購読内容.購読区分 = 購読区分.購読区分) LEFT JOIN [SELECT * FROM 紙誌]. As 紙誌 ON 購読内容.機関紙ID = 紙誌.機関紙ID"
    ''' <summary>
    ''' Three joins, so three parentheses. 会計年度 is matched on 組織台帳ID, so its yearly month columns
    ''' appear only when a 組織台帳 row exists for the person.
    ''' </summary>
    Shared _IJ組織台帳 As String = ") INNER JOIN 組織台帳 ON 基本台帳２.名前ID = 組織台帳.名前ID) LEFT JOIN 組織 ON 組織台帳.組織ID = 組織.組織ID) " & _
                    "LEFT JOIN [SELECT * FROM 会計年度]. As 会計年度 ON 組織台帳.組織台帳ID = 会計年度.[会計年度.会計ID]"
    Shared _LJ組織台帳 As String = ") LEFT JOIN 組織台帳 ON 基本台帳２.名前ID = 組織台帳.名前ID) LEFT JOIN 組織 ON 組織台帳.組織ID = 組織.組織ID) " & _
                    "LEFT JOIN [SELECT * FROM 会計年度]. As 会計年度 ON 組織台帳.組織台帳ID = 会計年度.[会計年度.会計ID]"
    ''' <summary>
    ''' Two joins, so two parentheses. 続柄 is reached through 世帯 and stays null whenever the person
    ''' has no 世帯 row.
    ''' </summary>
    Shared _LJ世帯 As String = ") LEFT JOIN 世帯 ON 基本台帳２.名前ID = 世帯.名前ID) LEFT JOIN 続柄 ON 世帯.続柄ID = 続柄.続柄ID"
    ''' <summary>
    ''' This fragment and the next three each add a single LEFT JOIN keyed on 名前ID, so each needs
    ''' exactly one "(" from the caller. A person with several matching rows is repeated once per
    ''' row.
    ''' </summary>
    Shared _LJ宣伝 As String = ") LEFT JOIN 宣伝 ON 基本台帳２.名前ID = 宣伝.名前ID"
    Shared _LJ会社 As String = ") LEFT JOIN 会社インデックス ON 基本台帳２.名前ID = 会社インデックス.名前ID"
    Shared _LJ日常活動 As String = ") LEFT JOIN 日常活動 ON 基本台帳２.名前ID = 日常活動.名前ID"
    Shared _LJ選択マーク As String = ") LEFT JOIN 選択マーク ON 基本台帳２.名前ID = 選択マーク.名前ID"

    'SELECT文(エクセル用)
    Shared _StrAll As String = "[基本台帳２.名前ID] AS [名前ID], [基本台帳２.名前] AS [名前], [基本台帳２.名前読み] AS [名前読み], [基本台帳２.市町村コード] AS [市町村コード], [基本台帳２.〒] AS [〒], [市町村コード.都道府県] & [市町村コード.郡市区町村] & [基本台帳２.町域M] & Switch([基本台帳２.町域S] IS NOT NULL AND [基本台帳２.番地] IS NOT NULL, [基本台帳２.町域S] & '-', [基本台帳２.町域S] IS NOT NULL AND [基本台帳２.番地] IS NULL, [基本台帳２.町域S]) & [基本台帳２.番地] & [基本台帳２.住所2M] & [基本台帳２.住所2S] & [基本台帳２.住所3] AS [住所], [基本台帳２.作成日] AS [作成日], [基本台帳２.更新日] AS [更新日], [基本台帳２.性別] AS [性別], [基本台帳２.生年月日] AS [生年月日], [基本台帳２.年齢] AS [年齢], [基本台帳２.TEL] AS [TEL], [基本台帳２.FAX] AS [FAX], [基本台帳２.携帯電話] AS [携帯電話], [基本台帳２.e-mail] AS [e_mail], [基本台帳２.職業] AS [職業], [基本台帳２.つながり] AS [つながり], [基本台帳２.郵送禁止者] AS [郵送禁止者], [基本台帳２.家族フラグ] AS [家族フラグ], [基本台帳２.家族名] AS [家族名], [基本台帳２.MapCode] AS [MapCode], [基本台帳２.基礎] AS [基礎], [基本台帳２.支部名] AS [支部名], [基本台帳２.印刷禁止フラグ] AS [印刷禁止フラグ], [基本台帳２.備考] AS [基本台帳_備考], [選対.支持内容詳細] AS [支持内容詳細], [選対.記号] AS [記号], [選対.対話詳細] AS [対話詳細], [選対.支持数] AS [支持数], [選対.担当者] AS [担当者], [選対.対話区分] AS [対話区分], [選対.留守電] AS [留守電], [選対.選挙更新日] AS [選挙更新日], [対話反応.説明] AS [対話反応_説明], [支持内容.支持内容] AS [支持内容], [支持内容.支持数フラグ] AS [支持数フラグ], [支持内容.説明] AS [支持内容_説明], [支持内容.ならび順] AS [支持内容_ならび順], [候補者.候補者名] AS [候補者名], [候補者.備考] AS [候補者_備考], [対話区分.対話区分内容] AS [対話区分内容], [選挙名.投票日] AS [投票日], [選挙名.終了フラグ] AS [終了フラグ], [選挙名.印刷抑止] AS [印刷抑止], [選挙名.備考] AS [選挙名_備考], [期間集計.選挙コード] AS [選挙コード], [期間集計.支持数] AS [期間集計_支持数], [期間集計.増分] AS [増分], [期間集計.選挙更新日] AS [期間集計_更新日], [期間集計.市町村コード] AS [期間集計_市町村コード], [期間集計.町域M] AS [期間集計_町域M], [期間集計.町域S] AS [期間集計_町域S], [期間集計.選挙ID] AS [期間集計_選挙ID], [期間集計.候補者ID] AS [期間集計_候補者ID], [期間集計.支部名] AS [期間集計_支部名], [期間集計.基礎] AS [期間集計_基礎], [期間集計.担当者] AS [期間集計_担当者], [購読内容.購読区分] As [購読区分], [購読内容.部数] As [部数], [購読内容.購読期間] As [購読期間], [購読内容.拡大者] As [拡大者], [購読内容.中止理由] As [中止理由], [購読内容.中止日] As [中止日], [購読内容.集金者] As [集金者], [購読内容.配達者] As [配達者], [購読内容.読者番号] As [読者番号], [購読区分.購読区分内容] As [購読区分内容], [紙誌.機関紙名] As [機関紙名], [組織台帳.役職] As [役職], [組織台帳.配布担当] As [配布担当], [組織台帳.配布番号] As [配布番号], [組織台帳.News] As [News], [組織台帳.ビラ担当番号] As [ビラ担当番号], [組織台帳.ビラ枚数] As [ビラ枚数], [組織台帳.ビラ範囲] As [ビラ範囲], [組織台帳.備考] As [組織台帳_備考], [組織.組織名] As [組織名], [組織.ビラ名称] As [ビラ名称], [組織.ビラメッセージ] As [ビラメッセージ], [組織.会計表示] As [会計表示], [会計年度.年度] As [年度], [会計年度.１月] As [1月], [会計年度.２月] As [2月], [会計年度.３月] As [3月], [会計年度.４月] As [4月], [会計年度.５月] As [5月], [会計年度.６月] As [6月], [会計年度.７月] As [7月], [会計年度.８月] As [8月], [会計年度.９月] As [9月], [会計年度.１０月] As [10月], [会計年度.１１月] As [11月], [会計年度.１２月] As [12月], [会計年度.備考] As [会計年度_備考], [世帯.順位] As [順位], [世帯.世帯代表者] As [世帯代表者], [世帯.連名フラグ] As [連名フラグ], [続柄.続柄] As [続柄], [続柄.ならび順] As [続柄_ならび順], [宣伝.ポスター種類] As [ポスター種類], [宣伝.ポスター枚数] As [ポスター枚数], [宣伝.貼出日時] As [貼出日時], [宣伝.掲示板] As [掲示板], [宣伝.掲示日時] As [掲示日時], [宣伝.ハンドマイク] As [ハンドマイク], [宣伝.宣伝日時] As [宣伝日時], [宣伝.小集会] As [小集会], [宣伝.実行日時] As [実行日時], [宣伝.参加人数] As 参加人数, [宣伝.備考] As [宣伝_備考], [会社インデックス.会社名] As [会社名], [会社インデックス.会社〒] As [会社〒], [会社インデックス.会社住所１] As [会社住所1], [会社インデックス.会社住所２] As [会社住所2], [会社インデックス.会社ＴＥＬ] As [会社TEL], [会社インデックス.内線] As [内線], [会社インデックス.部] As [部], [会社インデックス.部着順] As [部着順], [会社インデックス.課] As [課], [会社インデックス.課着順] As [課着順], [会社インデックス.係] As [係], [会社インデックス.係着順] As [係着順], [会社インデックス.備考] As [会社インデックス_備考], [日常活動.要求内容] As [要求内容], [日常活動.要求日付] As [要求日付], [日常活動.要求担当] As [要求担当], [日常活動.生活相談] AS [生活相談], [日常活動.相談日付] AS [相談日付], [日常活動.相談担当] AS [相談担当], [日常活動.備考] AS [日常活動_備考], [選択マーク.選択マーク1] AS [選択マーク1], [選択マーク.選択マーク2] AS [選択マーク2], [選択マーク.選択マーク3] AS [選択マーク3], [選択マーク.選択マーク4] AS [選択マーク4], [選択マーク.選択マーク5] AS [選択マーク5] FROM (((((((((((((((((((基本台帳２ INNER JOIN 市町村コード ON 基本台帳２.市町村コード = 市町村コード.コード ) LEFT JOIN 選対 ON 選対.名前ID = 基本台帳２.名前ID) LEFT JOIN 対話反応 ON 選対.記号 = 対話反応.記号) LEFT JOIN 支持内容 ON 選対.支持ID = 支持内容.支持ID) LEFT JOIN 候補者 ON 選対.候補者ID = 候補者.候補者ID) LEFT JOIN 対話区分 ON 選対.対話区分 = 対話区分.対話区分) LEFT JOIN 選挙名 ON 選対.選挙ID = 選挙名.選挙ID) LEFT JOIN 期間集計 ON 選対.選対ID = 期間集計.選対ID) LEFT JOIN [SELECT * FROM 購読内容]. As 購読内容 ON 基本台帳２.名前ID = 購読内容.名前ID) LEFT JOIN 購読区分 ON 購読内容.購読区分 = 購読区分.購読区分) LEFT JOIN [SELECT * FROM 紙誌]. As 紙誌 ON 購読内容.機関紙ID = 紙誌.機関紙ID) LEFT JOIN 組織台帳 ON 基本台帳２.名前ID = 組織台帳.名前ID) LEFT JOIN 組織 ON 組織台帳.組織ID = 組織.組織ID) LEFT JOIN [SELECT * FROM 会計年度]. As 会計年度 ON 組織台帳.組織台帳ID = 会計年度.[会計年度.会計ID]) LEFT JOIN 世帯 ON 基本台帳２.名前ID = 世帯.名前ID) LEFT JOIN 続柄 ON 世帯.続柄ID = 続柄.続柄ID) LEFT JOIN 宣伝 ON 基本台帳２.名前ID = 宣伝.名前ID) LEFT JOIN 会社インデックス ON 基本台帳２.名前ID = 会社インデックス.名前ID) LEFT JOIN 日常活動 ON 基本台帳２.名前ID = 日常活動.名前ID) LEFT JOIN 選択マーク ON 基本台帳２.名前ID = 選択マーク.名前ID"


'-------------------------------------------------------'
'------------------↓パブリックの定数↓------------------'
'-------------------------------------------------------'

    'プロパティ
    Public Shared ReadOnly Property CS基本台帳() As String
        Get
            ' The backing fields have no access modifier, so in a class they are private. Only
            ' code inside this class could reassign them, and every property just returns its
            ' field unchanged.
            Return _CS基本台帳
        End Get
    End Property

    Public Shared ReadOnly Property CS選対() As String
        Get
            Return _CS選対
        End Get
    End Property

    Public Shared ReadOnly Property CS購読内容() As String
        Get
            Return _CS購読内容
        End Get
    End Property

    Public Shared ReadOnly Property CS組織台帳() As String
        Get
            Return _CS組織台帳
        End Get
    End Property

    Public Shared ReadOnly Property CS世帯() As String
        Get
            Return _CS世帯
        End Get
    End Property

    Public Shared ReadOnly Property CS宣伝() As String
        Get
            Return _CS宣伝
        End Get
    End Property

    Public Shared ReadOnly Property CS会社() As String
        Get
            Return _CS会社
        End Get
    End Property

    Public Shared ReadOnly Property CS日常活動() As String
        Get
            Return _CS日常活動
        End Get
    End Property

    Public Shared ReadOnly Property CS選択マーク() As String
        Get
            Return _CS選択マーク
        End Get
    End Property

    Public Shared ReadOnly Property CS筆まめ() As String
        Get
            Return _CS筆まめ
        End Get
    End Property

    ''' <summary>
    ''' The base of every FROM clause, and the only join fragment with no leading ")". Because it is
    ''' an inner join, people whose 市町村コード has no matching コード are missing from every query built on
    ''' it.
    ''' </summary>
    Public Shared ReadOnly Property IJ市町村コード() As String
        Get
            Return _IJ市町村コード
        End Get
    End Property

    Public Shared ReadOnly Property IJ選対() As String
        Get
            Return _IJ選対
        End Get
    End Property

    Public Shared ReadOnly Property LJ選対() As String
        Get
            Return _LJ選対
        End Get
    End Property

    Public Shared ReadOnly Property IJ購読内容() As String
        Get
            Return _IJ購読内容
        End Get
    End Property

    Public Shared ReadOnly Property LJ購読内容() As String
        Get
            Return _LJ購読内容
        End Get
    End Property

    Public Shared ReadOnly Property IJ組織台帳() As String
        Get
            Return _IJ組織台帳
        End Get
    End Property

    Public Shared ReadOnly Property LJ組織台帳() As String
        Get
            Return _LJ組織台帳
        End Get
    End Property

    Public Shared ReadOnly Property LJ世帯() As String
        Get
            Return _LJ世帯
        End Get
    End Property

    Public Shared ReadOnly Property LJ宣伝() As String
        Get
            Return _LJ宣伝
        End Get
    End Property

    Public Shared ReadOnly Property LJ会社() As String
        Get
            Return _LJ会社
        End Get
    End Property

    Public Shared ReadOnly Property LJ日常活動() As String
        Get
            Return _LJ日常活動
        End Get
    End Property

    Public Shared ReadOnly Property LJ選択マーク() As String
        Get
            Return _LJ選択マーク
        End Get
    End Property

    Public Shared ReadOnly Property StrAll() As String
        Get
            ' The text starts at the column list, so the caller must prepend "SELECT ". All
            ' nineteen joins after the 市町村コード base are LEFT JOINs. It merges 住所1 and 住所2 into one
            ' [住所] and leaves out several ID columns that the CS lists include. Joins multiply
            ' rows: a person with two 購読内容 rows and two 組織台帳 rows comes out as four rows.
            Return _StrAll
        End Get
    End Property


'-------------------------------------------------------'
'------------------ ↓パブリックメソッド↓ ----------------'
'-------------------------------------------------------'

    'ログ出力
    Public Shared Sub ログ出力(Optional ByVal ex As Exception = Nothing)

        '正式な書き方
        Try
            'ログを書くテキストファイルのパス
            Dim ConfigDirPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            ' The log folder is per user, under the roaming application data folder.
            ' CreateDirectory also creates the missing alvolia parent folder.
            If Not System.IO.Directory.Exists(ConfigDirPath & "\alvolia\Meibo_Data_Tool_V1.0") Then
                System.IO.Directory.CreateDirectory(ConfigDirPath & "\alvolia\Meibo_Data_Tool_V1.0")
            End If
            ' The file is opened in append mode on every call, so entries accumulate across runs
            ' and nothing here trims the file.
            Dim logPath As String = ConfigDirPath & "\alvolia\Meibo_Data_Tool_V1.0\ErrorLog.log"
            ''書き込むメッセージ
            Dim strMsg As String = System.DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss")
            ' With no exception, only the timestamp line is written. In the format string, "/" is
            ' the current culture's date separator, so the written separator can differ by locale.
            If Not ex Is Nothing Then
                strMsg = strMsg & Environment.NewLine & ex.ToString
            End If
            ''StreamWriterの作成
            Dim sw As StreamWriter = Nothing
            ' A failure to open or write the file is swallowed here so that logging does not raise
            ' into the caller. Earlier failures, such as getting or creating the folder, reach the
            ' outer Catch instead.
            Try
                'ファイルを開く
                sw = New StreamWriter(logPath, True, System.Text.Encoding.GetEncoding("Shift-JIS"))
                'メッセージを書き込む
                sw.WriteLine(strMsg)
            Catch exLog As Exception
            Finally
                '閉じる
                If Not sw Is Nothing Then
                    ' Closing flushes the Shift-JIS text and releases the file, so the next call
                    ' can open it again for appending. The null check covers the case where the
                    ' constructor itself threw.
                    sw.Close()
                End If
            End Try

        Catch exept As Exception
            ' Only reached for failures outside the inner Try. The user then sees the raw
            ' exception text in a plain message box, and nothing is logged.
            MessageBox.Show(exept.ToString)
        End Try

    End Sub

    'プログラムエラーの付随ウィンドウを表示
    Public Shared Sub エラー表示(ex As Exception)

        ' ex must not be Nothing, since ex.ToString would throw. The full text, including the
        ' stack trace, is passed to the window.
        Dim ErrorWindow As New ErrorMessageWindow
        ErrorWindow.ErrorMessage = ex.ToString
        ' ShowDialog is modal: the caller waits here until the user closes the error window.
        ErrorWindow.ShowDialog()

    End Sub

    'ファイル名を変換(置換前 後)
    Public Shared Function ファイル名変換(置換前文字列 As String, 置換後文字列 As String) As String

        ファイル名変換 = Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(置換前文字列, "\", 置換後文字列), "/", 置換後文字列), ":", 置換後文字列), "*", 置換後文字列), "?", 置換後文字列), """", 置換後文字列), "<", 置換後文字列), ">", 置換後文字列), "|", 置換後文字列), "[", 置換後文字列), "]", 置換後文字列)

    End Function

    'シート名を変換(置換前 後)
    Public Shared Function シート名変換(置換前文字列 As String, 置換後文字列 As String) As String

        シート名変換 = Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(置換前文字列, "'", 置換後文字列), "’", 置換後文字列), "*", 置換後文字列), "＊", 置換後文字列), "/", 置換後文字列), "／", 置換後文字列), ":", 置換後文字列), "：", 置換後文字列), "?", 置換後文字列), "？", 置換後文字列), "[", 置換後文字列), "［", 置換後文字列), "]", 置換後文字列), "］", 置換後文字列), "\", 置換後文字列), "￥", 置換後文字列), "'", 置換後文字列), "’", 置換後文字列)

    End Function

    'UIの強制更新
    Public Shared Sub UIUpdate()

        ' Must run on the UI thread. CurrentDispatcher belongs to the calling thread, and only
        ' that thread's queue gets drained here.
        Dim frames As New System.Windows.Threading.DispatcherFrame()
        ' Background is a lower priority than rendering and input. ExitFrames therefore runs only
        ' after the work queued ahead of it at higher priority, such as pending layout and
        ' drawing, has been processed.
        System.Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, New System.Windows.Threading.DispatcherOperationCallback(AddressOf ExitFrames), frames)
        ' PushFrame starts a nested message loop and returns only once ExitFrames clears Continue.
        ' Event handlers can re-enter application code while it runs.
        System.Windows.Threading.Dispatcher.PushFrame(frames)

    End Sub
    ''' <summary>
    ''' Callback for UIUpdate. It has to take and return Object to match
    ''' DispatcherOperationCallback.
    ''' </summary>
    Public Shared Function ExitFrames(ByVal frames As Object) As Object

        ' Setting Continue to False ends the nested loop started by PushFrame, so UIUpdate
        ' returns.
        CType(frames, System.Windows.Threading.DispatcherFrame).Continue = False
        ' The return value is not used by UIUpdate, so Nothing is enough.
        Return Nothing

    End Function

    '上書き保存する場合のメッセージ
    Public Shared Function UpdateFileMsg() As MessageBoxResult

        ' vbCrLf puts the question on its own line. With YesNo buttons the result is
        ' either Yes or No.
        Return MessageBox.Show("保存先にファイルが存在します。" & vbCrLf & _
                                                         "ファイル名が同名の場合、データが上書きされますがこのまま保存してもよろしいですか？", _
                                            "ファイルの保存に関する注意", _
                                            System.Windows.MessageBoxButton.YesNo)

    End Function

    ''' <summary>
    ''' Being private, it stops any code outside the class from creating an instance. Everything is
    ''' reached through the Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

End Class
