''' <summary>Printing, to the CUPS printer PDF.</summary>
Public Class PrintTests

    ''' <summary>
    ''' Loads the 1040-ES form, writes "Street1" to "Street4" into the four numbered address fields,
    ''' saves the result as filled.pdf in the host folder and returns that path. Each voucher page
    ''' then carries its own marker text, so the printing tests can tell from the printed output
    ''' which pages went out.
    ''' </summary>
    Private Shared Function FilledVouchers(host As Host) As String
        host.Control.LoadPDF(host.FilePath("1040ES.PDF"))
        For n As Integer = 1 To 4
            host.Control.SetFormFieldText("1040ESAddress_" & n, "Street" & n)
        Next
        host.Control.SavePDF_WMF(host.FilePath("filled.pdf"))
        Return host.FilePath("filled.pdf")
    End Function

    <Fact>
    Public Sub PrintDocPrintsThePagesOfEachMode()
        Using host As New Host()
            Dim file As String = FilledVouchers(host)
            ' The third argument of PrintDoc picks the pages. The assertions below expect 0 to
            ' print the page holding Street1 and not Street2, 1 to print only Street2 (neither
            ' Street1 nor Street3), and 2 to print all four.
            Dim first As String = Host.Printed(Sub() host.Control.PrintDoc(file, "PDF", 0))
            Dim second As String = Host.Printed(Sub() host.Control.PrintDoc(file, "PDF", 1))
            Dim all As String = Host.Printed(Sub() host.Control.PrintDoc(file, "PDF", 2))
            Assert.Equal({True, False}, {first.Contains("Street1"), first.Contains("Street2")})
            Assert.Equal({False, True, False}, {second.Contains("Street1"), second.Contains("Street2"), second.Contains("Street3")})
            Assert.All({"Street1", "Street2", "Street3", "Street4"}, Sub(s) Assert.Contains(s, all))
            ' Printing a file that does not exist is expected to pass quietly: the Messages check
            ' below also covers this call.
            host.Control.PrintDoc(host.FilePath("none.pdf"), "PDF", 0)
            Assert.Empty(host.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub PrintPDFViewPreviewsTheShownFormWithoutItsButton()
        Using host As New Host()
            host.Control.LoadPDF(host.ButtonForm())
            host.Control.SetFormFieldText("taxpayerLastName_CurrentYear", "Lee")
            Dim printedFlags As Integer
            host.OnPreview = Sub()
                                 ' The preview callback takes the newest tmp*.tmp file in the temp
                                 ' folder as the copy being printed. It reads the /F annotation
                                 ' flags of the SpecifyBalanceDue field from it before the preview
                                 ' returns.
                                 Dim printing As String = New DirectoryInfo(Path.GetTempPath()).GetFiles("tmp*.tmp").OrderBy(Function(f) f.LastWriteTimeUtc).Last().FullName
                                 Using pdf As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(printing, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
                                     printedFlags = pdf.AcroForm.Fields("SpecifyBalanceDue").Elements.GetInteger("/F")
                                 End Using
                             End Sub
            Assert.Contains("Lee", Host.Printed(Sub() host.Control.PrintPDFView()))
            ' Bit value 2 of /F is the PDF Hidden annotation flag. The printed copy must hide the
            ' button, while the next line requires the on-screen box to stay visible.
            Assert.Equal(2, printedFlags And 2)
            Assert.True(host.Box("SpecifyBalanceDue").Visible)
            Assert.Empty(host.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub PrintPDFDocumentPreviewsTheChosenFile()
        Using host As New Host()
            host.FileAnswer = FilledVouchers(host)
            Assert.Contains("Street1", Host.Printed(Sub() host.Control.PrintPDFDocument()))
            ' A Nothing answer plays a cancelled file dialog. PrintPDFDocument must then print
            ' nothing and raise no message.
            host.FileAnswer = Nothing
            host.Control.PrintPDFDocument()
            Assert.Empty(host.Messages)
        End Using
    End Sub

End Class
