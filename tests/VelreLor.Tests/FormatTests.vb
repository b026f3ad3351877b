Imports System.Globalization
Imports System.Threading

''' <summary>Format and check values.</summary>
Public Class FormatTests

    ''' <summary>
    ''' With an empty key, SSNDIGITSONLY groups nine digits as 3-2-4 and EINDIGITSONLY as 2-7.
    ''' </summary>
    <Fact>
    Public Sub FormatsDigitsAsSsnAndEin()
        Using host As New Host()
            Assert.Equal("123-45-6789", host.Control.FormatFormFieldValue("", "123456789", "SSNDIGITSONLY"))
            Assert.Equal("12-3456789", host.Control.FormatFormFieldValue("", "123456789", "EINDIGITSONLY"))
        End Using
    End Sub

    ''' <summary>
    ''' Fixes the culture to en-US because the amount, decimal and currency outputs depend on its
    ''' separators and currency sign.
    ''' </summary>
    <Fact>
    Public Sub FormatFormFieldValueByEachFormatType()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Using host As New Host()
            ' Each case lists format type, input and expected output. AMOUNT rounds $1,234.56 to
            ' 1,235, and CURRENCY puts negatives in parentheses. Ten SSN digits keep the first
            ' nine, while too few digits, as in "1234", are returned unchanged. An unknown type
            ' such as NAME returns the input, and none of these cases shows a message.
            Dim cases = {({"DIGITS", "12a34", "1,234"}), ({"AMOUNT", "$1,234.56", "1,235"}), ({"AMOUNTWITHCENTS", "1234.5", "1,234.50"}),
                         ({"DECIMAL", "0.5", "0.50"}), ({"CURRENCY", "-1234.5", "($1234.50)"}), ({"DATEDIGITSONLY", "01-02-2020", "01/02/2020"}),
                         ({"DATEDIGITSONLY", "1/2/2020", "1/2/2020"}), ({"SSNDIGITSONLY", "123 45 67890", "123-45-6789"}), ({"SSNDIGITSONLY", "1234", "1234"}),
                         ({"SSN", "123456789", "123-45-6789"}), ({"SSN", "123-45-6789", "123-45-6789"}), ({"EIN", "12-3456789", "12-3456789"}), ({"EIN", "12345678901", "12-3456789"}),
                         ({"EINDIGITSONLY", "12-345", "12-345"}), ({"NAME", "ann", "ann"}), ({"DIGITS", "", ""})}
            For Each c In cases
                Assert.Equal(c(2), host.Control.FormatFormFieldValue("key", c(1), c(0)))
            Next
            Assert.Empty(host.Messages)
            ' "1-2" cannot be read as an amount, so it is returned unchanged and exactly one
            ' message is shown.
            Assert.Equal("1-2", host.Control.FormatFormFieldValue("key", "1-2", "AMOUNT"))
            Assert.Single(host.Messages)
        End Using
    End Sub

    ''' <summary>
    ''' FormatFieldValue also keeps its result in FormattedFieldValue. EIDFormat keeps the first
    ''' nine of ten digits, giving 12-3456789, and EINFormat leaves "12 34567" as given. A Nothing
    ''' input returns Nothing, and one message appears across these calls.
    ''' </summary>
    <Fact>
    Public Sub FormatFieldValueAsSsnOrEin()
        Using host As New Host()
            Assert.Equal("123-45-6789", host.Control.FormatFieldValue("k", "123-456789", PDFFormatField.SSNFormat))
            Assert.Equal("123-45-6789", host.Control.FormattedFieldValue)
            Assert.Equal("12-3456789", host.Control.FormatFieldValue("k", "1234567890", PDFFormatField.EIDFormat))
            Assert.Equal("12 34567", host.Control.FormatFieldValue("k", "12 34567", PDFFormatField.EINFormat))
            Assert.Null(host.Control.FormatFieldValue("k", Nothing, PDFFormatField.SSNFormat))
            Assert.Single(host.Messages)
        End Using
    End Sub

    ''' <summary>
    ''' ValidateFieldValue returns False and shows a message for each failed check. The fourth
    ''' argument names a field to compare with; a missing field such as "none" skips the comparison
    ''' and returns True. An empty SSN passes.
    ''' </summary>
    <Fact>
    Public Sub ValidateFieldValueChecksEachCase()
        Using host As New Host()
            host.Control.Load1040ES(host.Folder, 2)
            host.Control.SetFieldText("1040ESSpouseSSN_1", "987654321")
            Assert.True(host.Control.ValidateFieldValue("k", "123-45-6789", PDFValidateField.SSN, "1040ESSpouseSSN_1"))
            Assert.True(host.Control.ValidateFieldValue("k", "", PDFValidateField.SSN))
            Assert.False(host.Control.ValidateFieldValue("k", "123456789", PDFValidateField.SSN))
            Assert.False(host.Control.ValidateFieldValue("k", "12a-45-6789", PDFValidateField.SSN))
            ' The leading space fails the format check, and the value still matches the spouse
            ' SSN, so two messages appear; the second has two spaces after "same:" because the
            ' value keeps its space.
            Assert.False(host.Control.ValidateFieldValue("k", " 987-65-4321", PDFValidateField.SSN, "1040ESSpouseSSN_1"))
            Assert.True(host.Control.ValidateFieldValue("k", "12-3456789", PDFValidateField.EIN))
            Assert.False(host.Control.ValidateFieldValue("k", "123-456789", PDFValidateField.EID))
            Assert.False(host.Control.ValidateFieldValue("k", "ab", PDFValidateField.EIN))
            ' MATCH compares with the fifth argument regardless of case, so "EXEMPT" passes
            ' against "Exempt".
            Assert.True(host.Control.ValidateFieldValue("k", "EXEMPT", PDFValidateField.MATCH, , "Exempt"))
            Assert.False(host.Control.ValidateFieldValue("k", "no", PDFValidateField.MATCH, , "Exempt"))
            Assert.False(host.Control.ValidateFieldValue("k", "987-65-4321", PDFValidateField.DISTINCT, "1040ESSpouseSSN_1"))
            Assert.True(host.Control.ValidateFieldValue("k", "987-65-4320", PDFValidateField.DISTINCT, "1040ESSpouseSSN_1"))
            Assert.True(host.Control.ValidateFieldValue("k", "987-65-4321", PDFValidateField.SSN, "none"))
            Assert.True(host.Control.ValidateFieldValue("k", "987-65-4321", PDFValidateField.DISTINCT, "none"))
            Assert.Equal({"Invalid Format: ###-##-####", "SSN Field must contain only Numeric Values", "Invalid Format: ###-##-####",
                          "TaxPayer and Spouse SSN cannot be same:  987-65-4321", "Invalid Format: ##-#######", "EID/EIN Field must contain Numeric Values",
                          "This Field value must be Exempt", "TaxPayer and Spouse SSN cannot be same: 987-65-4321"}, host.Messages)
        End Using
    End Sub

    ''' <summary>
    ''' ExtractSSNFromString keeps digits and hyphens, ExtractDigitsFromString keeps digits only,
    ''' and ExtractNumbersFromString keeps digits, minus sign and decimal point, dropping "$" and
    ''' ",".
    ''' </summary>
    <Fact>
    Public Sub ExtractsKeepTheirCharacters()
        Using host As New Host()
            Assert.Equal("12345-6789", host.Control.ExtractSSNFromString("123 45-6789"))
            Assert.Equal("123456789", host.Control.ExtractDigitsFromString("123-45-6789"))
            Assert.Equal("-1234.5", host.Control.ExtractNumbersFromString("-$1,234.5"))
        End Using
    End Sub

End Class
