''' <summary>Read and write fields.</summary>
Public Class FieldTests

    ''' <summary>
    ''' SetFieldText formats by field, so 123456789 becomes 123-45-6789 and is written to copy _4
    ''' with OnFieldValueChange True. "$ 10" in Voucher1Dollars does not reach Voucher2Dollars,
    ''' because only fields differing in their _n suffix are copies.
    ''' </summary>
    <Fact>
    Public Sub SetFieldTextFormatsAndFillsTheCopies()
        Using host As New Host()
            host.Control.Load1040ES(host.Folder, 2)
            host.Control.SetFieldText("1040ESClientSSN_1", "123456789")
            Assert.Equal("123-45-6789", host.Control.GetFieldValue("1040ESClientSSN_4"))
            Assert.Contains("OnFieldValueChange True 1040ESClientSSN_1", host.Events)
            host.Control.SetFieldText("1040ESVoucher1Dollars", "$ 10")
            Assert.Equal("", host.Control.GetFieldValue("1040ESVoucher2Dollars"))
            Assert.Empty(host.Messages)
        End Using
    End Sub

    ''' <summary>
    ''' Each refused value shows exactly one message, in call order, and is not written.
    ''' </summary>
    <Fact>
    Public Sub SetFieldTextRefusesBadSsnEinAndExemptValues()
        Using host As New Host()
            host.Control.Load1040ES(host.Folder, 2)
            ' Contains a letter, so it gives the numeric message rather than the format one.
            host.Control.SetFieldText("1040ESSpouseSSN_2", "12a456789")
            ' "1234" is all digits but too short, so it fails the ###-##-#### format check.
            host.Control.SetFieldText("1040ESClientSSN_2", "1234")
            host.Control.SetFieldText("1040ESClientSSN_1", "123456789")
            ' The client's 123456789 was stored as 123-45-6789, so this spouse value equals it and
            ' is refused; the spouse field stays empty.
            host.Control.SetFieldText("1040ESSpouseSSN_1", "123-45-6789")
            Assert.Equal("", host.Control.GetFieldValue("1040ESSpouseSSN_1"))
            host.Control.Load1041ES(host.Folder)
            host.Control.SetFieldText("1041ES_EID_1", "12a45")
            ' Five digits fail the ##-####### EIN format.
            host.Control.SetFieldText("1041ES_EID_1", "12345")
            host.Control.Load_W4Form(host.Folder, 0)
            host.Control.SetFieldText("taxpayerExempt_CurrentYear", "no")
            ' "EXEMPT" matches "Exempt" regardless of case and is stored as typed, while "no" is
            ' refused.
            host.Control.SetFieldText("spouseExempt_CurrentYear", "EXEMPT")
            Assert.Equal({"SSN Field should be numeric", "Invalid Format: ###-##-####", "Taxpayer and Spouse SSN cannot be the same.",
                          "EID/EIN Field should be numeric", "Invalid Format: ##-#######", "This Field value must be Exempt"}, host.Messages)
            Assert.Equal("EXEMPT", host.Control.GetFieldValue("spouseExempt_CurrentYear"))
        End Using
    End Sub

    ''' <summary>
    ''' Empty or unknown keys. SetFieldText("") lets ArgumentOutOfRangeException reach the caller.
    ''' The other calls return "", Nothing or False, and across them all only two message boxes
    ''' appear, the last saying the field does not exist.
    ''' </summary>
    <Fact>
    Public Sub AnEmptyOrMissingKey()
        Using host As New Host()
            host.Control.Load1040ES(host.Folder, 2)
            Assert.Throws(Of ArgumentOutOfRangeException)(Sub() host.Control.SetFieldText("", "x"))
            Assert.Equal("", host.Control.GetFormFieldType(""))
            host.Control.SetFieldValue("", "x")
            host.Control.SetCheckBoxValue("none", True)
            Assert.Null(host.Control.GetFieldValue("none"))
            Assert.False(host.Control.DoesFormFieldExist("none"))
            Assert.Equal("The form field is not defined, or does not exist.", host.Messages.Last())
            Assert.Equal(2, host.Messages.Count)
        End Using
    End Sub

    ''' <summary>
    ''' SetFieldValue on _2 also fills _4, but SetFormFieldText on _3 writes only _3, so _4 keeps "1
    ''' Main St".
    ''' </summary>
    <Fact>
    Public Sub FieldsAndCheckBoxesAreReadAndWritten()
        Using host As New Host()
            host.Control.Load1040ES(host.Folder, 2)
            host.Control.SetFieldValue("1040ESAddress_2", "1 Main St")
            Assert.Equal("1 Main St", host.Control.GetFormFieldText("1040ESAddress_4"))
            host.Control.SetFormFieldText("1040ESAddress_3", "2 Side St")
            Assert.Equal("2 Side St", host.Control.GetFieldValue("1040ESAddress_3"))
            Assert.Equal("1 Main St", host.Control.GetFieldValue("1040ESAddress_4"))
            Assert.Equal("TextBox", host.Control.GetFormFieldType("1040ESAddress_3"))
            Assert.True(host.Control.DoesFormFieldExist("1040ESAddress_3"))
            ' SetFormFieldFocus must give keyboard focus to the viewer's box for that field.
            host.Control.SetFormFieldFocus("1040ESAddress_3")
            Assert.True(host.Box("1040ESAddress_3").Focused)

            host.Control.Load_W4Form(host.Folder, 0)
            ' SetCheckBox and SetCheckBoxValue both set the state that GetCheckBoxValue and the
            ' CheckBox control read back.
            host.Control.SetCheckBox("spouseSingle_CurrentYear", True)
            host.Control.SetCheckBoxValue("taxpayerSingle_CurrentYear", True)
            Assert.True(host.Control.GetCheckBoxValue("spouseSingle_CurrentYear"))
            Assert.True(CType(host.Box("taxpayerSingle_CurrentYear"), CheckBox).Checked)
            host.Control.SetCheckBoxValue("taxpayerSingle_CurrentYear", False)
            Assert.False(host.Control.GetCheckBoxValue("taxpayerSingle_CurrentYear"))
            ' Reading a text field as a check box does not throw; the cast error's text is shown
            ' as a message box instead.
            host.Control.GetCheckBoxValue("taxpayerSSN_CurrentYear")
            Assert.Equal({"Specified cast is not valid."}, host.Messages)
        End Using
    End Sub

    ''' <summary>
    ''' Block hides the field's box and marks the PDF field read-only.
    ''' </summary>
    <Fact>
    Public Sub ManageFilingStatusFieldsBlocksFillsAndChecks()
        Using host As New Host()
            host.Control.Load_W4Form(host.Folder, 0)
            host.Control.ManageFilingStatusFields("spouseSSN_CurrentYear", "", PDFFieldType.TextBox, PDFFillFields.Block)
            Assert.False(host.Box("spouseSSN_CurrentYear").Visible)
            Assert.True(host.Viewer.Document.Form.Fields("spouseSSN_CurrentYear").ReadOnly)
            ' Calling without the fill argument undoes the block: the box shows again and is
            ' editable. For a check box, "true" checks it.
            host.Control.ManageFilingStatusFields("spouseSSN_CurrentYear", "", PDFFieldType.TextBox)
            Assert.True(host.Box("spouseSSN_CurrentYear").Visible)
            Assert.False(CType(host.Box("spouseSSN_CurrentYear"), TextBox).ReadOnly)
            host.Control.ManageFilingStatusFields("spouseMarried_CurrentYear", "true", PDFFieldType.CheckBox)
            Assert.True(host.Control.GetCheckBoxValue("spouseMarried_CurrentYear"))
        End Using
    End Sub

    ''' <summary>
    ''' Copies are found by the _n numbering. The field renamed 1040ESAddress_Line shares the prefix
    ''' but has no number, so it stays empty, while writes to _1 and _2 still reach _4 with no
    ''' message.
    ''' </summary>
    <Fact>
    Public Sub TheCopiesOfAFieldAreTheFieldsNumberedLikeIt()
        Using host As New Host()
            host.Control.LoadPDF(host.Renamed("1040ES.PDF", "1040ESClientFirstName_1", "1040ESAddress_Line"))
            host.Control.SetFieldValue("1040ESAddress_1", "1 Main St")
            Assert.Equal("1 Main St", host.Control.GetFieldValue("1040ESAddress_4"))
            host.Control.SetFieldText("1040ESAddress_2", "2 Side St")
            Assert.Equal("2 Side St", host.Control.GetFieldValue("1040ESAddress_4"))
            Assert.Equal("", host.Control.GetFieldValue("1040ESAddress_Line"))
            Assert.Empty(host.Messages)
        End Using
    End Sub

    ''' <summary>
    ''' Because SetFormFieldText fills no copies, the _2 values can only come from CopyData(0, 1).
    ''' It pairs each _1 field with the same-named _2 field: the address is copied, "Lee" overwrites
    ''' "Old", and the empty first name stays empty.
    ''' </summary>
    <Fact>
    Public Sub CopyDataPairsTheFieldsOfTwoPages()
        Using host As New Host()
            host.Control.LoadPDF(host.FilePath("1040ES.PDF"))
            host.Control.SetFormFieldText("1040ESAddress_1", "1 Main St")
            host.Control.SetFormFieldText("1040ESClientLastName_1", "Lee")
            host.Control.SetFormFieldText("1040ESClientLastName_2", "Old")
            host.Control.CopyData(0, 1)
            Assert.Equal({"1 Main St", "", "Lee"}, {"Address", "ClientFirstName", "ClientLastName"}.Select(Function(f) host.Control.GetFieldValue("1040ES" & f & "_2")))
        End Using
    End Sub

End Class
