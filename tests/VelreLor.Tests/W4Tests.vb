''' <summary>W-4 for one or two years.</summary>
Public Class W4Tests

    <Fact>
    Public Sub Load_W4FormShowsTheYearsSelected()
        Using host As New Host()
            ' Mode 0 loads only the current-year form, and mode 1 loads only the future-year form.
            host.Control.Load_W4Form(host.Folder, 0)
            Assert.True(host.Control.DoesFormFieldExist("taxpayerSSN_CurrentYear"))
            Assert.False(host.Control.DoesFormFieldExist("taxpayerSSN_FutureYear"))
            host.Control.Load_W4Form(host.Folder, 1)
            Assert.NotNull(host.Box("taxpayerSSN_FutureYear"))
            Assert.False(host.Control.DoesFormFieldExist("taxpayerSSN_CurrentYear"))
            host.Control.Load_W4Form(host.Folder, 2)
            ' Mode 2 writes the combined W4_Form.pdf into the folder and shows it as two pages
            ' carrying both years' fields.
            Assert.True(File.Exists(host.FilePath("W4_Form.pdf")))
            Assert.Equal(2, host.Viewer.Document.Pages.Count)
            Assert.True(host.Control.DoesFormFieldExist("taxpayerSSN_CurrentYear"))
            Assert.True(host.Control.DoesFormFieldExist("taxpayerSSN_FutureYear"))
            host.Control.Load_W4Form(host.Folder, 3)
            ' Mode 3 leaves no document shown and, as the Messages check below confirms, reports
            ' nothing.
            Assert.Null(host.Viewer.Document)
            Assert.Empty(host.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub SetW4DataAndMaritalStatusFillEachYear()
        Using host As New Host()
            host.Control.Load_W4Form(host.Folder, 2)
            ' Only the year named in the first argument is filled: taxpayer allowances "3" and
            ' spouse additional amount "40" land in the future-year fields. The current-year
            ' fields stay empty.
            host.Control.SetW4Data("FutureYear", "3", "120", "1", "40")
            Assert.Equal("3", host.Control.GetFieldValue("taxpayerTotalAllowances_FutureYear"))
            Assert.Equal("40", host.Control.GetFieldValue("spouseAdditionalAmount_FutureYear"))
            Assert.Equal("", host.Control.GetFieldValue("taxpayerTotalAllowances_CurrentYear"))
            host.Control.W4_MaritalStatus(1, 2)
            ' With both years loaded, W4_MaritalStatus(1, 2) sets the current-year spouse to
            ' single and the future-year taxpayer to married. It clears the future-year taxpayer's
            ' single box.
            Assert.True(host.Control.GetCheckBoxValue("spouseSingle_CurrentYear"))
            Assert.True(host.Control.GetCheckBoxValue("taxpayerMarried_FutureYear"))
            Assert.False(host.Control.GetCheckBoxValue("taxpayerSingle_FutureYear"))
            host.Control.W4_MaritalStatus(9, 5)
            ' Values 9 and 5 keep the current-year spouse box checked but clear the future-year
            ' taxpayer's married box.
            Assert.True(host.Control.GetCheckBoxValue("spouseSingle_CurrentYear"))
            Assert.False(host.Control.GetCheckBoxValue("taxpayerMarried_FutureYear"))
            Assert.Empty(host.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub MaritalStatusOfOneYear()
        Using host As New Host()
            host.Control.Load_W4Form(host.Folder, 1)
            host.Control.W4_MaritalStatus(0, 1)
            ' With only the future-year form loaded, (0, 1) checks spouseMarried_FutureYear.
            Assert.True(host.Control.GetCheckBoxValue("spouseMarried_FutureYear"))
            host.Control.W4_MaritalStatus(3, 0)
            ' (3, 0) checks taxpayerSingle_FutureYear and unchecks married, so the two boxes stay
            ' exclusive.
            Assert.True(host.Control.GetCheckBoxValue("taxpayerSingle_FutureYear"))
            Assert.False(host.Control.GetCheckBoxValue("taxpayerMarried_FutureYear"))
        End Using
    End Sub

    <Fact>
    Public Sub CopiesBetweenYearsAndPersons()
        Using host As New Host()
            host.Control.Load_W4Form(host.Folder, 2)
            host.Control.SetFieldText("taxpayerFirstName_CurrentYear", "Ann")
            host.Control.SetFieldText("taxpayerTotalAllowances_CurrentYear", "2")
            host.Control.Copy_NextYear(host.Folder)
            Assert.Equal("Ann", host.Control.GetFieldValue("taxpayerFirstName_FutureYear"))
            ' Copy_NextYear carries the name into the future year but not the allowance count.
            Assert.Equal("", host.Control.GetFieldValue("taxpayerTotalAllowances_FutureYear"))

            host.Control.SetFieldText("spouseLastName_CurrentYear", "Lee")
            host.Control.SetCheckBoxValue("spouseNameDiffers_FutureYear", True)
            ' With False, the spouse's current-year fields are copied onto the future year.
            host.Control.Duplicate_W4TaxPayer(host.Folder, False)
            Assert.Equal("Lee", host.Control.GetFieldValue("spouseLastName_FutureYear"))
            ' SetFieldText takes text fields only: the name-differs box shows the cast error, yet gets its state.
            Assert.Equal("Specified cast is not valid.", host.Messages.Single())
            ' The box checked before the copy ends up unchecked.
            Assert.False(host.Control.GetCheckBoxValue("spouseNameDiffers_FutureYear"))

            ' Mode 1 copies the taxpayer onto the spouse for the current year only, leaving the
            ' future-year spouse empty.
            host.Control.CopyTaxPayer_Spouse(host.Folder, 1)
            Assert.Equal("Ann", host.Control.GetFieldValue("spouseFirstName_CurrentYear"))
            Assert.Equal("", host.Control.GetFieldValue("spouseFirstName_FutureYear"))
            host.Control.CopyTaxPayer_Spouse(host.FilePath("none"), 2)
            host.Control.Copy_NextYear(host.FilePath("none"))
            ' The count of 2 includes the earlier cast message, so these two calls with a missing
            ' folder add only one message between them.
            Assert.Equal(2, host.Messages.Count)
        End Using
    End Sub

End Class
