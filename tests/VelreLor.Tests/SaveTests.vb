''' <summary>Save the filled form.</summary>
Public Class SaveTests

    <Fact>
    Public Sub SaveTempPDFDocumentWritesTheFilledFormInTheFolder()
        Using host As New Host()
            ' Filing status 2 is used so that no client or spouse fields are blocked while the
            ' form is filled.
            host.Control.Load1040ES(host.Folder, 2)
            host.Control.SetFieldText("1040ESClientFirstName_1", "Ann")
            Dim saved As String = host.FilePath("saved")
            Directory.CreateDirectory(saved)
            host.Control.SaveTempPDFDocument(saved, "1040ES.PDF")
            ' The name is entered on voucher 1 but read from voucher 3's field in the saved file.
            ' The saved form is therefore expected to carry the same first name on the other
            ' vouchers.
            Assert.Equal("Ann", Host.PdfValue(Path.Combine(saved, "1040ES.PDF"), "1040ESClientFirstName_3"))
            ' The "none" folder was never created. Saving there must fail with exactly the one
            ' message "Unable to save the pdf" and no exception.
            host.Control.SaveTempPDFDocument(host.FilePath("none"), "1040ES.PDF")
            Assert.Equal({"Unable to save the pdf"}, host.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub SavePDFDocumentAndSavePDF_WMFWriteTheChosenFileAndDeletePDFFileRemovesIt()
        Using host As New Host()
            host.Control.Load_W4Form(host.Folder, 0)
            host.Control.SetFieldText("taxpayerLastName_CurrentYear", "Lee")
            host.Control.SetCheckBoxValue("taxpayerMarried_CurrentYear", True)
            host.FileAnswer = host.FilePath("chosen.pdf")
            host.Control.SavePDFDocument()
            Assert.Equal("Lee", Host.PdfValue(host.FilePath("chosen.pdf"), "taxpayerLastName_CurrentYear"))
            ' A checked box is stored in the saved PDF as the name "/Yes", not as a Boolean.
            Assert.Equal("/Yes", Host.PdfValue(host.FilePath("chosen.pdf"), "taxpayerMarried_CurrentYear"))

            host.Control.SavePDF_WMF(host.FilePath("wmf.pdf"))
            Assert.Equal("Lee", Host.PdfValue(host.FilePath("wmf.pdf"), "taxpayerLastName_CurrentYear"))
            ' DeletePDFFile removes a file written by SavePDF_WMF; the next line checks that it is
            ' gone from disk.
            host.Control.DeletePDFFile(host.FilePath("wmf.pdf"))
            Assert.False(File.Exists(host.FilePath("wmf.pdf")))
            Assert.Empty(host.Messages)
        End Using
    End Sub

End Class
