''' <summary>Show a PDF form, show several PDFs as one, pages and zoom.</summary>
Public Class ViewerTests

    <Fact>
    Public Sub LoadPDFShowsTheFormFields()
        Using host As New Host()
            host.Control.LoadPDF(host.FilePath("W4_CurrentYear.pdf"))
            ' The current-year W-4 has 24 fields. Merging it with the future-year form below
            ' doubles this to 48.
            Assert.Equal(24, host.Viewer.Document.Form.Fields.Count)
            Assert.IsType(Of TextBox)(host.Box("taxpayerFirstName_CurrentYear"))
            Assert.IsType(Of CheckBox)(host.Box("taxpayerSingle_CurrentYear"))
            ' GetFormFieldType reports the field kind as a string, matching the CheckBox control
            ' created for it.
            Assert.Equal("CheckBox", host.Control.GetFormFieldType("taxpayerSingle_CurrentYear"))
            Assert.Empty(host.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub OpenDocumentAndLoadTempDocumentShowTheFileGiven()
        Using host As New Host()
            host.FileAnswer = host.FilePath("1041ES.PDF")
            ' OpenDocument loads the path returned by the host's file dialog and records it in
            ' FilePath.
            host.Control.OpenDocument()
            Assert.Equal(host.FilePath("1041ES.PDF"), host.Control.FilePath)
            Assert.NotNull(host.Box("1041ESYear_1"))
            host.Control.LoadTempDocument(host.FilePath("W4_FutureYear.pdf"))
            Assert.NotNull(host.Box("spouseEIN_FutureYear"))
            host.Control.SetFieldText("spouseEIN_FutureYear", "123456789")
            ' Nine digits entered in an EIN field are read back formatted, so "123456789" becomes
            ' "12-3456789".
            Assert.Equal("12-3456789", host.Control.GetFieldValue("spouseEIN_FutureYear"))
            Assert.Empty(host.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub AMissingFileOrACancelledDialogKeepsTheShownForm()
        Using host As New Host()
            host.Control.LoadPDF(host.FilePath("1040ES.PDF"))
            Dim shown = host.Viewer.Document
            host.Control.LoadPDF(host.FilePath("none.pdf"))
            host.Control.LoadForm(host.FilePath("none.pdf"), PdfFormType.ES1040)
            host.Control.LoadTempDocument(host.FilePath("none.pdf"))
            host.FileAnswer = Nothing
            host.Control.OpenDocument()
            ' None of the four failed loads replaces the shown document: the missing file through
            ' three loaders and the cancelled dialog all leave the same object. They also add no
            ' message.
            Assert.Same(shown, host.Viewer.Document)
            Assert.Empty(host.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub MergeFormsAndLoadMultiplePDFShowTheFilesAsOne()
        Using host As New Host()
            ' MergeForms takes the paths as one semicolon-separated string. Two one-page W-4s give
            ' a two-page document.
            host.Control.MergeForms(host.FilePath("W4_CurrentYear.pdf") & ";" & host.FilePath("W4_FutureYear.pdf"), PdfFormType.W4)
            Assert.Equal(2, host.Viewer.Document.Pages.Count)
            Assert.Equal(48, host.Viewer.Document.Form.Fields.Count)
            Assert.NotNull(host.Box("taxpayerSSN_CurrentYear"))
            ' The future-year box is looked up after moving to the second page, where that form's
            ' fields are.
            host.Control.NavigateNextPage()
            Assert.NotNull(host.Box("taxpayerSSN_FutureYear"))
            host.Control.SetFieldText("taxpayerSSN_FutureYear", "123456789")
            ' An SSN entered as nine digits reads back as "123-45-6789".
            Assert.Equal("123-45-6789", host.Control.GetFieldValue("taxpayerSSN_FutureYear"))

            host.Control.LoadMultiplePDF(host.FilePath("1040ES.PDF") & ";" & host.FilePath("1041ES.PDF"))
            ' The 1040-ES and 1041-ES files combine into eight pages in total.
            Assert.Equal(8, host.Viewer.Document.Pages.Count)
            ' DoesFormFieldExist finds a field of the last voucher without navigating to its page.
            Assert.True(host.Control.DoesFormFieldExist("1041ESYear_4"))
            Assert.Empty(host.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub AnEmptyEntryInTheNamesLeavesNoForm()
        Using host As New Host()
            host.Control.LoadPDF(host.FilePath("1040ES.PDF"))
            ' The trailing semicolon makes an empty second entry. Unlike a missing file, this
            ' clears the viewer: Document becomes Nothing.
            host.Control.MergeForms(host.FilePath("1040ES.PDF") & ";", PdfFormType.ES1040)
            Assert.Null(host.Viewer.Document)
            host.Control.LoadMultiplePDF(host.FilePath("1040ES.PDF") & ";")
            Assert.Null(host.Viewer.Document)
            ' The failed merge and the failed multi-load add one message each.
            Assert.Equal(2, host.Messages.Count)
        End Using
    End Sub

    <Fact>
    Public Sub NavigationMovesWithinTheDocument()
        Using host As New Host()
            host.Control.Load1040ES(host.Folder, 2)
            ' The last page holds voucher 4's fields.
            host.Control.NavigateLastPage()
            Assert.NotNull(host.Box("1040ESClientSSN_4"))
            host.Control.NavigateNextPage()
            ' Moving next from the last page does not go past it; the viewer reports PageNumber 3
            ' there.
            Assert.Equal(3, host.Viewer.PageNumber)
            host.Control.NavigatePreviousPage()
            Assert.NotNull(host.Box("1040ESClientSSN_3"))
            host.Control.NavigateFirstPage()
            ' Moving back from the first page stays on it, so voucher 1's box is still shown.
            host.Control.NavigatePreviousPage()
            Assert.NotNull(host.Box("1040ESClientSSN_1"))
        End Using
    End Sub

    <Fact>
    Public Sub ZoomFitAndContentUpdates()
        Using host As New Host()
            host.Control.Load1040ES(host.Folder, 2)
            host.Control.SetZoom(150)
            Assert.Equal(150.0F, host.Control.GetZoom())
            ' At 150 percent the address box is 375 pixels wide, which is 250 at 100 percent
            ' scaled by 1.5.
            Assert.Equal(375, host.Box("1040ESAddress_1").Width)
            host.Control.SetZoom(200)
            host.Control.SetZoom(10)
            ' Neither 200 nor 10 changes the zoom; it stays at the 150 set before.
            Assert.Equal(150.0F, host.Control.GetZoom())
            host.Control.ViewerFitWidth()
            Dim fitWidth As Single = host.Control.GetZoom()
            ' Fit-width zoom is (client width - 20) * 100 / 612, where 612 points is the width of
            ' a US Letter page. For example, a 632-pixel client area gives 100 percent. The check
            ' allows two decimal places.
            Assert.Equal((host.Viewer.ClientSize.Width - 20) * 100.0F / 612, fitWidth, 2)
            host.Control.ViewerFitMode()
            ' Whole-page fit must not zoom in further than fitting the width.
            Assert.True(host.Control.GetZoom() <= fitWidth)

            host.Control.BeginContentUpdate()
            host.Control.SetFormFieldText("1040ESAddress_1", "1 Main St")
            ' Between BeginContentUpdate and EndContentUpdate the field value is set but not yet
            ' shown in the box.
            Assert.Equal("", host.Box("1040ESAddress_1").Text)
            host.Control.EndContentUpdate()
            host.Control.RefreshDisplay()
            ' EndContentUpdate followed by RefreshDisplay brings the stored text into the box.
            Assert.Equal("1 Main St", host.Box("1040ESAddress_1").Text)

            host.Control.DisablePDF()
            ' DisablePDF turns off the viewer control itself.
            Assert.False(host.Viewer.Enabled)
        End Using
    End Sub

End Class
