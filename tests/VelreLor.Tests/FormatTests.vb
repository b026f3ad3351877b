Public Class FormatTests

    <Fact>
    Public Sub FormatsDigitsAsSsnAndEin()
        Using host As New Host()
            Assert.Equal("123-45-6789", host.Control.FormatFormFieldValue("", "123456789", "SSNDIGITSONLY"))
            Assert.Equal("12-3456789", host.Control.FormatFormFieldValue("", "123456789", "EINDIGITSONLY"))
        End Using
    End Sub

End Class
