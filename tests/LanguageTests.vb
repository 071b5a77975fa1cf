' Checks the English language files the program reads at run time: that with no stored language
' choice ReadLanguage loads English, that every phrase number the source code asks for is in the
' loaded phrase table, and that ReadTips numbers the tips from 1 in file order. General.Phrases
' and the tips tables are shared state filled by these reads, so each test runs the read it
' depends on first.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports Xunit

Public Class LanguageTests

    ''' <summary>
    ''' CreateSubKey opens the key or creates it, and DeleteValue with False does nothing when no
    ''' language is stored, so this works on a fresh account too.
    ''' </summary>
    Private Shared Sub UseEnglish()
        Using Key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Landaren\uMark 4")
            Key.DeleteValue("Language", False)
        End Using
        General.ReadLanguage()
    End Sub

    <Fact>
    Public Sub ReadLanguageLoadsEnglishWhenNoneIsChosen()
        UseEnglish()
        Assert.Equal("en", General.Lang)
        Assert.Equal("OK", General.Phrases("99"))
        ' The help file MenuItem13_Click opens lies beside the phrases.
        Assert.True(File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Languages", "en", "uMark.chm")))
    End Sub

    <Fact>
    Public Sub EveryPhraseTheCodeAsksForIsInTheFile()
        Dim Dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until File.Exists(Path.Combine(Dir.FullName, "src", "uMark4.vbproj"))
            Dir = Dir.Parent
        Loop
        Dim Ids As New SortedSet(Of Integer)
        For Each VbFile As String In Directory.GetFiles(Path.Combine(Dir.FullName, "src"), "*.vb")
            ' Matches only literal numbers, as in Phrases("99") or Phrases.Item("99"); a phrase
            ' number built at run time is not found here.
            For Each M As Match In Regex.Matches(File.ReadAllText(VbFile), "Phrases(?:\.Item)?\(""(\d+)""\)")
                Ids.Add(CInt(M.Groups(1).Value))
            Next
        Next
        UseEnglish()
        Assert.NotEmpty(Ids)
        Assert.Empty(Ids.Where(Function(Id) Not General.Phrases.ContainsKey(Id.ToString)))
    End Sub

    <Fact>
    Public Sub ReadTipsKeepsEveryTipUnderItsNumber()
        General.Lang = "en"
        General.ReadTips()
        Dim Lines As Integer = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Languages", "en", "Tips.txt")).Length
        ' The numbers must be exactly 1 to the line count in order, so a file of 40 lines must
        ' give tips 1..40.
        Assert.Equal(Enumerable.Range(1, Lines), General.Nums)
        For Each Num As Integer In General.Nums
            ' htTips is keyed by the number as a string, not by the Integer in Nums.
            Assert.False(String.IsNullOrEmpty(CStr(General.htTips(Num.ToString))))
        Next
    End Sub
End Class
