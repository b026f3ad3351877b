''' <summary>Field rules from ValidationsAndRestrictions.xml.</summary>
Public Class ValidationTests

    <Fact>
    Public Sub LoadFormAppliesMaxLengthAndFailedRulesReachTheHost()
        Using host As New Host()
            host.Control.LoadForm(host.FilePath("1040ES.PDF"), PdfFormType.ES1040)
            ' MaxLength comes from the rules file. The SSN limit of 11 fits the ###-##-####
            ' pattern, and 32767, the TextBox default, means the Dollars field has no length rule.
            Assert.Equal(20, CType(host.Box("1040ESClientFirstName_1"), TextBox).MaxLength)
            Assert.Equal(11, CType(host.Box("1040ESClientSSN_1"), TextBox).MaxLength)
            Assert.Equal(32767, CType(host.Box("1040ESVoucher1Dollars"), TextBox).MaxLength)

            host.Control.SetFormFieldText("1040ESClientSSN_1", "12-3")
            Assert.False(host.Control.ValidateFormFieldValue("1040ESClientSSN_1", "12-3"))
            ' A value that fails its rule is cleared from the field, leaving "" rather than the
            ' bad text.
            Assert.Equal("", host.Control.GetFormFieldText("1040ESClientSSN_1"))
            Assert.True(host.Control.ValidateFormFieldValue("1040ESClientSSN_1", "123-45-6789"))
            Assert.False(host.Control.ValidateFormFieldValue("1040ESVoucher1Dollars", "none"))
            Assert.True(host.Control.ValidateFormFieldValue("1040ESVoucher1Dollars", "$ 5"))
            ' Each failure raises one OnValidationFailure event holding the field name and the
            ' rule's message. The two failures above come in call order, and the passing checks
            ' add no events.
            Assert.Equal({"OnValidationFailure 1040ESClientSSN_1: Invalid Format: ###-##-####", "OnValidationFailure 1040ESVoucher1Dollars: Enter an amount"},
                         host.Events.Where(Function(e) e.StartsWith("OnValidation")))
            Assert.Equal("Enter an amount", host.Control.GetFormFieldValidationErrorMessage("1040ESVoucher1Dollars"))
            ' Fields without a rule, an empty name, an unknown name and an empty value all pass
            ' validation.
            Assert.True(host.Control.ValidateFormFieldValue("1040ESAddress_1", "anything"))
            Assert.True(host.Control.ValidateFormFieldValue("", "anything"))
            Assert.True(host.Control.ValidateFormFieldValue("none", "anything"))
            Assert.True(host.Control.ValidateFormFieldValue("1040ESClientSSN_1", ""))
            ' Asking for the error message of a field that has no rule throws KeyNotFoundException
            ' instead of returning empty text.
            Assert.Throws(Of KeyNotFoundException)(Sub() host.Control.GetFormFieldValidationErrorMessage("1040ESAddress_1"))
            Assert.Empty(host.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub AFailedRuleWithAnOverrideValuePutsItInPlace()
        Using host As New Host()
            ' The folder path is passed with a trailing slash.
            host.Control.LoadValidations(host.Folder & "/")
            host.Control.LoadPDF(host.FilePath("1041ES.PDF"))
            ' With no form type set, the 1041-ES rule does not apply yet, so "1" passes.
            Assert.True(host.Control.ValidateFormFieldValue("1041ES_EID_1", "1"))
            host.Control.PDFFormType = PdfFormType.ES1041
            Assert.False(host.Control.ValidateFormFieldValue("1041ES_EID_1", "1"))
            ' The failed rule's override value replaces the entered text. Its event carries an
            ' empty message after the colon.
            Assert.Equal("00-0000000", host.Control.GetFormFieldText("1041ES_EID_1"))
            Assert.Equal("OnValidationFailure 1041ES_EID_1: ", host.Events.Single())
        End Using
    End Sub

    <Fact>
    Public Sub DisabledValidationsLeaveTheFormAsThePdfHasIt()
        Using host As New Host()
            ' Validations are switched off before LoadForm, so no MaxLength is applied and the
            ' first-name box keeps the default 32767.
            host.Control.EnableFormFieldValidations = False
            host.Control.LoadForm(host.FilePath("1040ES.PDF"), PdfFormType.ES1040)
            Assert.Equal(32767, CType(host.Box("1040ESClientFirstName_1"), TextBox).MaxLength)
            host.Control.LoadValidations(host.FilePath("none") & "/")
            ' Loading rules from a missing folder still reports one message, even with validations
            ' disabled.
            Assert.Single(host.Messages)
        End Using
    End Sub

End Class
