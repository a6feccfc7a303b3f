Imports Xunit

''' <summary>
''' The parts of DRTClass that run without WPF and Jet: the name rules and the SQL fragments that
''' the export windows join into Access queries.
''' </summary>
Public Class DRTClassTests

    Private Shared Function Count(text As String, c As Char) As Integer
        Return text.Count(Function(x) x = c)
    End Function

    <Fact>
    Public Sub ファイル名変換_ReplacesEveryCharacterWindowsForbidsInFileNames()
        Assert.Equal("a〓b〓c〓d〓e〓f〓g〓h〓i〓j〓k〓l", DRTClass.ファイル名変換("a\b/c:d*e?f""g<h>i|j[k]l", "〓"))
        ' Full-width forms and apostrophes are legal in file names and stay.
        Assert.Equal("日刊＊ニュース's：版", DRTClass.ファイル名変換("日刊＊ニュース's：版", "〓"))
    End Sub

    <Fact>
    Public Sub シート名変換_ReplacesHalfAndFullWidthFormsExcelForbidsInSheetNames()
        Assert.Equal("〓〓〓〓〓〓〓〓〓〓〓〓〓〓〓〓", DRTClass.シート名変換("'’*＊/／:：?？[［]］\￥", "〓"))
        ' Characters that sheet names allow stay, so a candidate name keeps its < > | and quotes.
        Assert.Equal("高橋<一郎>|""代表""", DRTClass.シート名変換("高橋<一郎>|""代表""", "〓"))
    End Sub

    <Fact>
    Public Sub JoinFragments_CloseOneParenthesisForEachOneTheFromClauseOpens()
        Dim LJ As String = DRTClass.LJ選対 & DRTClass.LJ購読内容 & DRTClass.LJ組織台帳 & DRTClass.LJ世帯 &
            DRTClass.LJ宣伝 & DRTClass.LJ会社 & DRTClass.LJ日常活動 & DRTClass.LJ選択マーク
        For Each fragment In {DRTClass.IJ選対, DRTClass.IJ購読内容, DRTClass.IJ組織台帳, LJ}
            Assert.StartsWith(")", fragment)
            Assert.Equal(0, Count(fragment, "("c))
        Next
        Assert.Equal(7, Count(DRTClass.IJ選対, ")"c))
        Assert.Equal(7, Count(DRTClass.LJ選対, ")"c))
        Assert.Equal(3, Count(DRTClass.IJ購読内容, ")"c))
        Assert.Equal(3, Count(DRTClass.IJ組織台帳, ")"c))
        Assert.Equal(19, Count(LJ, ")"c))
        Assert.DoesNotContain(")", DRTClass.IJ市町村コード)

        ' StrAll carries its own FROM clause, so its parentheses balance with 19 after FROM.
        Dim From As String = DRTClass.StrAll.Substring(DRTClass.StrAll.IndexOf(" FROM "))
        Assert.Equal(Count(DRTClass.StrAll, "("c), Count(DRTClass.StrAll, ")"c))
        Assert.StartsWith(" FROM " & New String("("c, 19) & DRTClass.IJ市町村コード.TrimEnd(), From)
        Assert.Equal(19, Count(From, ")"c))
    End Sub

    <Fact>
    Public Sub ColumnFragments_OnlyTheBasicListComesWithoutALeadingComma()
        Assert.False(DRTClass.CS基本台帳.StartsWith(","))
        Assert.False(DRTClass.CS筆まめ.StartsWith(","))
        For Each fragment In {DRTClass.CS選対, DRTClass.CS購読内容, DRTClass.CS組織台帳, DRTClass.CS世帯,
                              DRTClass.CS宣伝, DRTClass.CS会社, DRTClass.CS日常活動, DRTClass.CS選択マーク}
            Assert.StartsWith(", ", fragment)
        Next
    End Sub

End Class
