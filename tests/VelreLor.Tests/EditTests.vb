''' <summary>A user edits a field in the viewer.</summary>
Public Class EditTests

    ''' <summary>
    ''' LoadForm with a form type applies that form's rules when a field is left. On ES1040, "ann"
    ''' becomes "ANN" and 123456789 becomes 123-45-6789 in the box; on ES1041, "Estate OF Ann"
    ''' becomes lower case. Each edit raises only OnFormFieldEndEdit, carrying the final value.
    ''' </summary>
    <Fact>
    Public Sub ATypedFormAppliesItsCaseAndFormatRules()
        Using host As New Host()
            host.Control.LoadForm(host.FilePath("1040ES.PDF"), PdfFormType.ES1040)
            host.Type("1040ESClientFirstName_1", "ann")
            host.Type("1040ESClientSSN_1", "123456789")
            Assert.Equal("ANN", host.Control.GetFormFieldText("1040ESClientFirstName_1"))
            Assert.Equal("123-45-6789", host.Box("1040ESClientSSN_1").Text)
            ' Loading another form replaces the first, while host.Events keeps gathering across
            ' both forms.
            host.Control.LoadForm(host.FilePath("1041ES.PDF"), PdfFormType.ES1041)
            host.Type("1041ESEstateName_1", "Estate OF Ann")
            Assert.Equal({"OnFormFieldEndEdit 1040ESClientFirstName_1=ANN", "OnFormFieldEndEdit 1040ESClientSSN_1=123-45-6789",
                          "OnFormFieldEndEdit 1041ESEstateName_1=estate of ann"}, host.Events)
        End Using
    End Sub

    ''' <summary>
    ''' After LoadPDF no form type is set, so the host's own FieldKeyDown handler formats and
    ''' validates. The value then reaches the other numbered copies, here _1 to _2 and _4, and each
    ''' edit raises FieldKeyDown followed by OnFieldValueChange True.
    ''' </summary>
    <Fact>
    Public Sub APlainFormWritesTheHostsResultToTheCopies()
        Using host As New Host()
            AddHandler host.Control.FieldKeyDown, Sub(key, value)
                                                      ' Only SSN keys are handled, so the address passes
                                                      ' through unchanged to its _4 copy.
                                                      If Not key.Contains("SSN") Then Return
                                                      Dim formatted As String = host.Control.FormatFieldValue(key, value, PDFFormatField.SSNFormat)
                                                      host.Control.ValidateFieldValue(key, formatted, PDFValidateField.SSN)
                                                  End Sub
            host.Control.LoadPDF(host.FilePath("1040ES.PDF"))
            host.Type("1040ESClientSSN_1", "123456789")
            Assert.Equal("123-45-6789", host.Control.GetFieldValue("1040ESClientSSN_4"))
            ' "12" fails the SSN format check, so copy _2 stays empty, yet OnFieldValueChange True
            ' is still raised.
            host.Type("1040ESClientSSN_1", "12")
            Assert.Equal("", host.Control.GetFieldValue("1040ESClientSSN_2"))
            host.Type("1040ESAddress_1", "9 Oak Rd")
            Assert.Equal("9 Oak Rd", host.Control.GetFieldValue("1040ESAddress_4"))
            Assert.Equal({"FieldKeyDown 1040ESClientSSN_1=123456789", "OnFieldValueChange True 1040ESClientSSN_1",
                          "FieldKeyDown 1040ESClientSSN_1=12", "OnFieldValueChange True 1040ESClientSSN_1",
                          "FieldKeyDown 1040ESAddress_1=9 Oak Rd", "OnFieldValueChange True 1040ESAddress_1"}, host.Events)
            ' The single message comes from the "12" edit; the nine-digit value passes.
            Assert.Equal({"Invalid Format: ###-##-####"}, host.Messages)
        End Using
    End Sub

    ''' <summary>
    ''' On the W-4 copy whose first check box is the push button SpecifyBalanceDue, a check box
    ''' click must report its new state as True. A button click reports only its name, and neither
    ''' shows a message.
    ''' </summary>
    <Fact>
    Public Sub ACheckBoxReportsItsNewStateAndAButtonItsName()
        Using host As New Host()
            host.Control.LoadForm(host.ButtonForm(), PdfFormType.W4)
            host.Click("taxpayerSingle_CurrentYear")
            Assert.True(host.Control.GetCheckBoxValue("taxpayerSingle_CurrentYear"))
            host.Click("SpecifyBalanceDue")
            Assert.Equal({"OnFormFieldEndEdit taxpayerSingle_CurrentYear=True", "OnFieldButtonPressed SpecifyBalanceDue"}, host.Events)
            Assert.Empty(host.Messages)
        End Using
    End Sub

End Class
