Imports System.IO
Imports PribeZo.MainModule

' GenerateSMS writes a message into numbered files with the footer of an unregistered copy.
Public Class MessageFileTests
    ''' <summary>
    ''' Expected footer; a short message ends with it twice, and each part of a split message ends
    ''' with it once.
    ''' </summary>
    Private Const Footer As String = " Powered by www.smsvendor.example"
    ''' <summary>
    ''' Random folder under the temp path, ending in a separator so file names join by plain
    ''' concatenation.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & Path.DirectorySeparatorChar

    ''' <summary>
    ''' Each test gets a fresh folder here, because GenerateSMS expects it to exist.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    <Fact>
    Public Sub ShortTextGoesIntoOneFile()
        GenerateSMS(folder, "sms", "Hello there")
        Assert.Equal("Hello there" & Footer & Footer, File.ReadAllText(folder & "sms.txt"))
        Assert.False(File.Exists(folder & "sms_1.txt"))
    End Sub

    <Fact>
    Public Sub LongTextIsCutAtAWordIntoNumberedFiles()
        ' Forty five-character "word " units, less the final space, give 199 characters, too many
        ' for one file.
        Dim text As String = String.Join(" ", Enumerable.Repeat("word", 40))
        GenerateSMS(folder, "sms", text)
        Dim first As String = File.ReadAllText(folder & "sms.txt")
        Dim second As String = File.ReadAllText(folder & "sms_1.txt")
        ' The cut at 130 characters falls exactly after the 26th "word ", on a word boundary.
        Assert.Equal(text.Substring(0, 130) & Footer, first)
        Assert.StartsWith(" ", second)
        Assert.EndsWith(Footer, second)
        Assert.False(File.Exists(folder & "sms_2.txt"))
    End Sub
End Class
