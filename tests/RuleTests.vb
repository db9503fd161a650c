Imports PribeZo.MainModule

' The number and text rules that sending rests on.
Public Class RuleTests
    <Fact>
    Public Sub Add91KeepsTheLastTenDigits()
        ' The leading 0 of eleven digits is dropped; shorter input is kept whole.
        Assert.Equal("917700900123", Add91("07700900123"))
        Assert.Equal("9112345", Add91("12345"))
    End Sub

    <Fact>
    Public Sub PrependCntryCodeKeepsPhoneLenDigits()
        ' PrependCntryCode reads these module-level settings, so they must be set before the call.
        PhoneLen = "10"
        CountryCodes = "44"
        Assert.Equal("447700900123", PrependCntryCode("07700900123"))
        Assert.Equal("4412345", PrependCntryCode("12345"))
    End Sub

    <Fact>
    Public Sub RepSplCharRemovesLineBreaks()
        ' CR, LF and CRLF are removed, not turned into spaces, so "a" and "b" join.
        Assert.Equal("ab c", RepSplChar("a" & vbCrLf & "b" & vbLf & " c" & vbCr))
    End Sub
End Class
