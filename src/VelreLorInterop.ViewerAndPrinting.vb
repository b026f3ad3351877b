' Hosts a PDF viewer inside a user control and exposes its operations to callers: field styling,
' saving, zoom and page navigation, form-field access and validation, and printing. Field
' highlight defaults are captured once in pdf4vbFormFieldWidgets on the first styling call, and
' the later Fill calls restore those values. Printing goes through the shared pdfFile render
' object and the counters noPage2Print and currentPage. PrintDoc, PrintPDFView or PrintPDFDocument
' set these first, and the print event handlers then read them page by page. Field edits flow from
' the viewer's end-edit event through formatting and validation back into the document.
Imports O2S.Components.PDFView4NET
Imports O2S.Components.PDFRender4NET
Imports System.Drawing.Printing
Imports System.IO
Imports O2S.Components.PDFView4NET.Forms
Imports System.Collections.Generic
Imports System.Linq
Imports VelreLor.PdfFormType

Partial Public Class VelreLorInterop
    Inherits UserControl

    'xml document for validation rules

    'the below code is added to reset the highlight color form the second call.

    ' added 20121015

    Private Sub SetFieldHighlightColor(ByVal _fieldKey As String, ByVal fillType As PDFFillFields, ByVal loopCount As Integer)
        Try
            ' The field is looked up by key in the viewer's current document, and only its first
            ' widget is styled below.
            Dim _field As Forms.PDFField = pdfView4NetDisplay.Document.Form.Fields(_fieldKey)

            'get the default highlight color form the pdf document
            If (pdf4vbFormFieldWidgets.DefaultHighlightColor Is Nothing) Then
                pdf4vbFormFieldWidgets.DefaultHighlightColor = _field.Widgets(0).BackColor
                pdf4vbFormFieldWidgets.DefaultBorderStyle = _field.Widgets(0).BorderStyle
                pdf4vbFormFieldWidgets.DefaultBorderColor = _field.Widgets(0).BorderColor
                pdf4vbFormFieldWidgets.DefaultBorderWidth = _field.Widgets(0).BorderWidth
            End If

            Select Case fillType
                Case PDFFillFields.Fill
                    ' Fill puts back the cached defaults, which undoes an earlier Empty or Block
                    ' on this field.
                    _field.Widgets(0).BackColor = pdf4vbFormFieldWidgets.DefaultHighlightColor
                    _field.Widgets(0).BorderStyle = pdf4vbFormFieldWidgets.DefaultBorderStyle
                    _field.Widgets(0).BorderColor = pdf4vbFormFieldWidgets.DefaultBorderColor
                    _field.Widgets(0).BorderWidth = pdf4vbFormFieldWidgets.DefaultBorderWidth
                Case PDFFillFields.Empty
                    ' Empty makes the background transparent for every field type; only check
                    ' boxes and combo boxes also get their border changed.
                    _field.Widgets(0).BackColor = New O2S.Components.PDFView4NET.Graphics.PDFRgbColor(Color.Transparent)
                    If _field.Type = PDFFieldType.CheckBox Then
                        'remore the highlight border color when the field is empty
                        _field.Widgets(0).BorderStyle = pdf4vbFormFieldWidgets.DefaultBorderStyle
                        _field.Widgets(0).BorderColor = New O2S.Components.PDFView4NET.Graphics.PDFRgbColor(Color.Black)
                        _field.Widgets(0).BorderWidth = 0.5
                    ElseIf _field.Type = Forms.PDFFieldType.ComboBox Then
                        _field.Widgets(0).BorderStyle = Annotations.PDFBorderStyle.Solid
                        _field.Widgets(0).BorderColor = New O2S.Components.PDFView4NET.Graphics.PDFRgbColor(Color.Transparent)
                        _field.Widgets(0).BorderWidth = 0.0
                    End If
                Case PDFFillFields.Block
                    ' Block paints the control's blockColor with a thin black inset border.
                    _field.Widgets(0).BackColor = New O2S.Components.PDFView4NET.Graphics.PDFRgbColor(Me.blockColor)
                    _field.Widgets(0).BorderStyle = Annotations.PDFBorderStyle.Inset
                    _field.Widgets(0).BorderColor = New O2S.Components.PDFView4NET.Graphics.PDFRgbColor(Color.Black)
                    _field.Widgets(0).BorderWidth = 0.5
            End Select
        Catch ex As Exception
            ' Any failure, such as a key with no matching field, is reported in a message box and
            ' not rethrown, so callers continue.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
    End Sub

    Public Sub SavePDF_WMF(ByVal fullPath As String)
        Trace.WriteLine("entering SavePDF_WMF...")
        ' Only combo boxes are collected, because they are the only fields whose styling is
        ' cleared around the save.
        Dim viewFields As List(Of Forms.PDFField) = pdfView4NetDisplay.Document.Form.Fields.ToList

        Dim comboBoxNames As List(Of String) = (From field In viewFields Where field.Type = Forms.PDFFieldType.ComboBox _
                                                    Select field.Name).ToList()
        Dim dirName As String = Path.GetDirectoryName(fullPath)
        ' If the target directory does not exist, nothing is saved and no error is raised.
        If Directory.Exists(dirName) Then
            'First, set the back color to Transparent so, the back color will not save
            'in the PDf document
            For Each comboBoxName As String In comboBoxNames
                ' The combo-box backgrounds are cleared before saving so that the on-screen
                ' highlight is not written into the file.
                SetFieldHighlightColor(comboBoxName, PDFFillFields.Empty, 0)

            Next

            ' FileMode.Create overwrites any existing file at fullPath.
            Dim fs = New System.IO.FileStream(fullPath, System.IO.FileMode.Create)
            Try
                pdfView4NetDisplay.Document.Save(fs)
            Finally
                fs.Close()
                fs.Dispose()

                'Now Set the Highlight Color, otherwise the field will not look as it should
                For Each comboBoxName As String In comboBoxNames
                    ' Restoring inside Finally brings the on-screen highlight back even when Save
                    ' throws, although that exception still leaves this method.
                    SetFieldHighlightColor(comboBoxName, PDFFillFields.Fill, 0)
                Next
            End Try
        End If
    End Sub

    Public Function Hwnd() As IntPtr
        Try
            ' If reading Handle throws, the message is shown and the function returns IntPtr.Zero,
            ' its default value.
            Hwnd = Me.Handle
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
    End Function

    Public Sub ViewerFitMode()
        Try
            ' Fit-in-view sizes the page so that the whole page is visible, while FitWidth below
            ' matches only the page width.
            pdfView4NetDisplay.ZoomMode = PDFZoomMode.FitInView
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
    End Sub

    Public Sub ViewerFitWidth()
        Try
            pdfView4NetDisplay.ZoomMode = PDFZoomMode.FitWidth
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
    End Sub

    Public Sub DisablePDF()
        Try
            Me.pdfView4NetDisplay.Enabled = False
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
    End Sub

    Public Sub NavigateNextPage()
        Try
            ' Each navigation call is skipped when the viewer control is Nothing, so it is
            ' harmless before the viewer exists.
            If Not (pdfView4NetDisplay Is Nothing) Then
                pdfView4NetDisplay.GoToNextPage()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
    End Sub

    Public Sub NavigatePreviousPage()
        Try
            If Not (pdfView4NetDisplay Is Nothing) Then
                pdfView4NetDisplay.GoToPrevPage()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
    End Sub

    Public Sub NavigateFirstPage()
        Try
            If Not (pdfView4NetDisplay Is Nothing) Then
                pdfView4NetDisplay.GoToFirstPage()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
    End Sub

    Public Sub NavigateLastPage()
        Try
            If Not (pdfView4NetDisplay Is Nothing) Then
                pdfView4NetDisplay.GoToLastPage()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
    End Sub

    Public Sub DeletePDFFile(ByVal filePathDel As String)
        Try
            ' A missing file is ignored, and other failures such as a locked file are shown in a
            ' message box.
            If File.Exists(filePathDel) Then
                File.Delete(filePathDel)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
    End Sub

    Public Sub PrintPDFDocument()
        Try
            Dim f As New OpenFileDialog
            Dim fname As String = ""

            f.Filter = "PDF Files|*.pdf|All Files|*.*"
            f.FilterIndex = 0


            ' Cancelling the dialog leaves the method before any existing pdfFile is disposed.
            If f.ShowDialog = DialogResult.OK Then
                fname = f.FileName
            Else
                Exit Sub
            End If

            If Not pdfFile Is Nothing Then
                ' Any render file still held from an earlier print is released before the field is
                ' reassigned.
                pdfFile.Dispose()
            End If
            pdfFile = O2S.Components.PDFRender4NET.PDFFile.Open(fname)
            ' The preview dialog is modal, so the file is disposed only after the user closes it.
            PrintPreviewDialog.ShowDialog()
            pdfFile.Dispose()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
    End Sub

    Public Sub PrintPDFView()
        Try
            ' GetTempFileName creates an empty file; it is deleted so that Save below writes a
            ' fresh document under that unique name.
            Dim tempFileName As String = Path.GetTempFileName()
            ' Zero makes the page handlers start at index 0 and print a single page, because only
            ' the value 2 advances through the pages.
            noPage2Print = 0

            If File.Exists(tempFileName) Then
                File.Delete(tempFileName)
            End If
            Dim doc As PDFDocument = DisplayDocument
            ' The balance-due push button is optional; on forms without it, f is Nothing and the
            ' hide and restore steps are skipped.
            Dim f As PDFPushButtonField = doc.Form.Fields("SpecifyBalanceDue")

            ' hide the fields which are to be removed from the pdf before printing
            If Not f Is Nothing Then
                f.Widgets(0).VisibilityStatus = PDFFieldWidgetVisibilityStatus.Hidden
            End If

            ' The button is hidden only while this copy is written, so the printed copy leaves it
            ' out and the on-screen form keeps it.
            doc.Save(tempFileName)
            If Not f Is Nothing Then
                f.Widgets(0).VisibilityStatus = PDFFieldWidgetVisibilityStatus.Visible
            End If

            pdfFile = O2S.Components.PDFRender4NET.PDFFile.Open(tempFileName)
            ' The serial number is applied to the render object before any page is drawn from it.
            pdfFile.SerialNumber = pdf4viewNet_serialNumber
            PrintPreviewDialog.WindowState = FormWindowState.Maximized

            ' A zoom of 2 opens the preview at 200 percent, in the maximized window set just
            ' above.
            PrintPreviewDialog.PrintPreviewControl.Zoom = 2
            PrintPreviewDialog.ShowDialog()

            ' ShowDialog is modal, so the render file is released and the temp file deleted only
            ' after the preview window closes.
            pdfFile.Dispose()
            File.Delete(tempFileName)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
    End Sub

    Public Function DoesFormFieldExist(ByVal fieldKey As String) As Boolean
        Try

            'to check whether the form field exist or not, developed specially for California state
            'compliance code begins
            Dim formField As Forms.PDFField

            ' A document with no fields returns False without a lookup.
            If pdfView4NetDisplay.Document.Form.Fields.Count > 0 Then
                formField = pdfView4NetDisplay.Document.Form.Fields(fieldKey)
                'compare the name of the field, to be super sure
                If Not formField Is Nothing Then
                    ' The trimmed names must match exactly, so a lookup that comes back with a
                    ' field of a different name still counts as absent.
                    If formField.Name.Trim = fieldKey.Trim Then
                        ' The function returns False by default, including when the lookup throws.
                        DoesFormFieldExist = True
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
        ' compliance code ends here
    End Function

    Public Sub PrintDoc(ByVal printFileName As String, ByVal printerName As String, ByVal page_Print As Integer)
        Try
            ' A missing file makes the call do nothing, with no message.
            If System.IO.File.Exists(printFileName) Then

                ' page_Print chooses the pages: 1 prints only page index 1, 2 prints every page
                ' from index 0, and any other value prints only index 0.
                noPage2Print = page_Print

                If noPage2Print = 1 Then
                    ' Page indexes start at 0, as the all-pages loop in the PrintPage handler
                    ' shows, so 1 here means the second page.
                    currentPage = 1
                Else
                    currentPage = 0
                End If

                ' The file is opened for the duration of Print and disposed right after it
                ' returns or fails.
                pdfFile = O2S.Components.PDFRender4NET.PDFFile.Open(printFileName)
                pdfFile.SerialNumber = pdf4viewNet_serialNumber

                Dim document = New PrintDocument

                ' set the printer properties
                document.PrinterSettings.PrinterName = printerName
                ' start the printing process
                AddHandler document.PrintPage, AddressOf printDocument_PrintPage

                Try
                    document.Print()
                Finally
                    pdfFile.Dispose()
                End Try
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
    End Sub

    Private Sub tsbOpenFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbOpenFile.Click
        OpenDocument()
    End Sub

    Private Sub tsbSaveFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbSaveFile.Click
        SavePDFDocument()
    End Sub

    Private Sub tsbPrintPDF_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbPrintPDF.Click
    End Sub

    Private Sub printDocument_BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles printDocument.BeginPrint

        ' The same start-page rule as in PrintDoc is applied for print jobs run through the
        ' printDocument field.
        If noPage2Print = 1 Then
            currentPage = 1
        Else
            currentPage = 0
        End If
    End Sub

    Private Sub printDocument_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles printDocument.PrintPage

        Try
            ' The page size is in PDF points (1/72 inch), while PageBounds are in hundredths of an
            ' inch.
            Dim pdfSize As O2S.Components.PDFRender4NET.PDFSize = pdfFile.GetPageSize(currentPage)
            'Get a page ratio to determine if the orientation is portrait or landscape
            Dim pdfPageRatio As Single = pdfSize.Width / pdfSize.Height
            'Get the printer page ratio
            Dim printerPageRatio As Single = e.PageBounds.Width / e.PageBounds.Height
            ' The printer page is converted to points, so a Letter page of 850 by 1100 gives 612
            ' by 792.
            Dim printerPageWidth As Single = 72 * e.PageBounds.Width / 100
            Dim printerPageHeight As Single = 72 * e.PageBounds.Height / 100

            ' A landscape page on portrait paper is turned 90 degrees after shifting the origin
            ' right by the paper width. For example, a page of 792 by 612 points has a ratio of
            ' about 1.29, and Letter paper has a ratio of about 0.77.
            If pdfPageRatio > 1.0F And printerPageRatio < 1.0F Then
                e.Graphics.TranslateTransform(printerPageWidth, 0, Drawing2D.MatrixOrder.Prepend)
                e.Graphics.RotateTransform(90)
            End If
            ' A portrait page on landscape paper is turned -90 degrees after shifting the origin
            ' down by the paper height; square ratios of exactly 1 are never rotated.
            If pdfPageRatio < 1.0F And printerPageRatio > 1.0F Then
                e.Graphics.TranslateTransform(0, printerPageHeight, Drawing2D.MatrixOrder.Prepend)
                e.Graphics.RotateTransform(-90)
            End If

            pdfFile.RenderPage(currentPage, e.Graphics, 0, 0, O2S.Components.PDFView4NET.Printing.PDFPrintContent.All)


            ' Only mode 2 steps forward; HasMorePages stays False otherwise, so the job ends after
            ' this one page.
            If noPage2Print = 2 Then
                currentPage = currentPage + 1
                ' For a three-page file, the indexes 0, 1 and 2 print and the job stops when
                ' currentPage reaches 3.
                e.HasMorePages = (currentPage < pdfFile.PageCount)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
    End Sub

    Private Sub printDocument_QueryPageSettings(ByVal sender As Object, ByVal e As System.Drawing.Printing.QueryPageSettingsEventArgs) Handles printDocument.QueryPageSettings
        Dim pdfSize As O2S.Components.PDFRender4NET.PDFSize = pdfFile.GetPageSize(currentPage)
        ' The paper is sized to match the PDF page, converting points to hundredths of an inch;
        ' for example, 612 by 792 points gives 850 by 1100.
        e.PageSettings.PaperSize = New PaperSize
        e.PageSettings.PaperSize.Width = 100 * pdfSize.Width / 72.0
        e.PageSettings.PaperSize.Height = 100 * pdfSize.Height / 72.0
    End Sub

    Private Sub Pdf4VBInteropControl_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    Public Sub SetFormFieldText(ByVal fieldKey As String, ByVal fieldValue As String)
        'messy set value , PDFField, PdfView, PDFDocument
        Try
            ' Failures, such as a key with no field, are shown in a message box and the value is
            ' left unchanged.
            Me.pdfView4NetDisplay.Document.Form.Fields(fieldKey).Value = fieldValue
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
    End Sub

    Public Function GetFormFieldText(ByVal fieldKey As String) As String
        ' There is no error handling here, so a missing field surfaces as an exception to the
        ' caller.
        Return Me.pdfView4NetDisplay.Document.Form.Fields(fieldKey).Value
    End Function


    ''' <summary>
    ''' Get the validation error message for the specified form field.
    ''' </summary>
    Public Function GetFormFieldValidationErrorMessage(ByVal fieldKey As String) As String
        ' The message comes straight from the field's validation entry, with no fallback for keys
        ' that have no entry.
        Return Me.fieldValidations.Item(fieldKey).Message
    End Function

    Public Sub SetZoom(ByVal zoomPercent As Single)
        ' Both bounds are exclusive, so 10 and 200 themselves are ignored just like values outside
        ' the range.
        If zoomPercent > 10 And zoomPercent < 200 Then
            Me.pdfView4NetDisplay.Zoom = zoomPercent
        End If

    End Sub

    Public Function GetZoom() As Single
        Return Me.pdfView4NetDisplay.Zoom
    End Function

    Public Function ValidateFormFieldValue(ByVal fieldKey As String, ByVal valueToValidate As String) As Boolean
        Trace.WriteLine("entering ValidateFormFieldValue...")

        ' The result starts as True, so every early exit and every skipped check reports the value
        ' as valid.
        ValidateFormFieldValue = True

        ' exit if there is no fieldKey which can arise
        ' example: checking a field state which is not there for
        ' other form types
        If String.IsNullOrEmpty(fieldKey) Then
            Exit Function
        End If

        'this is to avoid validation for check box types.
        If pdfView4NetDisplay.Document.Form.Fields(fieldKey)?.Type = PDFFieldType.CheckBox Then
            Trace.WriteLine("INFO:  skipping form field validation for checkbox.")
            Exit Function
        End If

        Try

            ' check whether the fieldValidations is Nothing
            If Me.fieldValidations Is Nothing Then
                Trace.WriteLine("WARNING:  form field validation definitions not found, or do not exist.")
                ' The validation rules are loaded lazily on first use when they have not been
                ' loaded yet.
                LoadFormFieldValidations()
            Else
                Trace.WriteLine(Me.fieldValidations.Count.ToString & " form field validations found.")
            End If
            ' nothing to validate ? then true
            If String.IsNullOrEmpty(valueToValidate) Then
                Trace.WriteLine("nothing to validate")
                Return True
            End If

            ' Forms whose type is NONE skip rule checking entirely and return True.
            If Me._pdfFormType <> PdfFormType.NONE Then
                Trace.WriteLine("beginning validation of " & fieldKey)

                If Me.fieldValidations.ContainsKey(fieldKey) Then
                    Trace.WriteLine("found validation info for " & fieldKey)
                    If ValidateField(fieldKey, valueToValidate) Then
                        'form validation succeeded
                    Else
                        ' check to see if we replace the value with a default value
                        If Me.fieldValidations(fieldKey).ReplaceFailureDefault Then
                            Trace.WriteLine("replacing failure with default...")
                            Trace.WriteLine("value = " & Me.fieldValidations(fieldKey).ReplaceFailureDefaultValue)
                            ' replace the value with the default (most likely empty string)
                            Me.pdfView4NetDisplay.Document.Form.Fields(fieldKey).Value = Me.fieldValidations(fieldKey).ReplaceFailureDefaultValue
                        End If

                        If Not String.IsNullOrEmpty(fieldValidations(fieldKey).ReplaceFailureOverrideValue) Then
                            Trace.WriteLine("replacing failure with override...")
                            pdfView4NetDisplay.Document.Form.Fields(fieldKey).Value = fieldValidations(fieldKey).ReplaceFailureOverrideValue
                        End If

                        'return false because form field validation failed
                        ValidateFormFieldValue = False
                        ' ValidationFailed receives the field's configured message so that callers
                        ' can report it.
                        ValidationFailed(fieldKey, fieldValidations(fieldKey).Message)
                    End If

                Else
                    Trace.WriteLine(fieldKey & " not found or does not exist.")
                End If
            Else
                Trace.WriteLine("WARNING:  form field type undefined.")
            End If

        Catch ex As System.Exception
            ' Exceptions are only traced, and the function returns whatever result it had reached,
            ' which is usually True.
            Trace.WriteLine("ERROR:  " & ex.Message)
        End Try
        Trace.WriteLine("leaving ValidateFormFieldValue...")
    End Function

    Private Sub pdfPageView_FieldEndEdit(ByVal sender As Object, ByVal e As O2S.Components.PDFView4NET.FieldEditEventArgs) _
        Handles pdfView4NetDisplay.FieldEndEdit

        Trace.WriteLine("entering pdfPageView_FieldEndEdit...")

        Try
            Dim fieldValue As String
            ' Forms of type NONE take a separate path: KeyDownEvent_Field runs first, and the
            ' method then reads _isValidField and _formattedFieldValue to choose the value that is
            ' stored.
            If Me._pdfFormType = PdfFormType.NONE Then
                Dim newValue As String = e.Field.Value.ToString()

                KeyDownEvent_Field(e.Field.Name, e.Field.Value.ToString())
                If (_isValidField = False) Then
                    ' An invalid entry is stored as Nothing, and a non-empty formatted value
                    ' replaces the raw text.
                    newValue = Nothing
                Else
                    If Not String.IsNullOrEmpty(Me._formattedFieldValue) Then
                        newValue = Me._formattedFieldValue
                    End If
                End If

                SetFieldValue(e.Field.Name, newValue)
                FieldValueChange(True, e.Field.Name)

                ' Read-only fields keep their current styling, while editable ones get the cached
                ' default highlight and border back.
                If (IsReadOnlyField(e.Field.Name) = False) Then
                    e.FieldWidget.BackColor = pdf4vbFormFieldWidgets.DefaultHighlightColor
                    e.FieldWidget.BorderColor = pdf4vbFormFieldWidgets.DefaultBorderColor
                    e.FieldWidget.BorderStyle = pdf4vbFormFieldWidgets.DefaultBorderStyle
                    e.FieldWidget.BorderWidth = pdf4vbFormFieldWidgets.DefaultBorderWidth
                End If
                ' Both flags are reset so that the next edit starts from a clean state.
                Me._formattedFieldValue = String.Empty
                _isValidField = True
            End If

            fieldValue = e.Field.Value

            ' The validation-driven path runs only for typed forms, so NONE forms never reach
            ' FormFieldEndEdit here.
            If (Me._pdfFormType <> PdfFormType.NONE) Then
                If (IsReadOnlyField(e.Field.Name) = False) Then
                    e.FieldWidget.BackColor = pdf4vbFormFieldWidgets.DefaultHighlightColor
                End If

                'added uppercase and formating flags
                If Not Me.fieldValidations Is Nothing Then

                    If Me.fieldValidations.ContainsKey(e.Field.Name) = True Then
                        ' The uppercase, lowercase and format steps run in that order and each
                        ' writes back to the document, so when both case flags are set the
                        ' lowercase result wins.
                        If (Me.fieldValidations(e.Field.Name).Uppercase = True) Then
                            fieldValue = e.Field.Value.ToString().ToUpper
                            Me.pdfView4NetDisplay.Document.Form.Fields(e.Field.Name).Value = fieldValue
                        End If

                        If (Me.fieldValidations(e.Field.Name).Lowercase = True) Then
                            fieldValue = e.Field.Value.ToString().ToLower
                            Me.pdfView4NetDisplay.Document.Form.Fields(e.Field.Name).Value = fieldValue
                        End If

                        If Not String.IsNullOrEmpty(Me.fieldValidations(e.Field.Name).FormatType) Then
                            ' Formatting works on the field's current value and sets fieldValue to
                            ' the result, which is the value passed on below.
                            fieldValue = FormatFormFieldValue(e.Field.Name, e.Field.Value, _
                                                              Me.fieldValidations(e.Field.Name).FormatType)
                            Me.pdfView4NetDisplay.Document.Form.Fields(e.Field.Name).Value = fieldValue
                        End If
                    Else
                        ' Fields that have no validation entry are stored unchanged through
                        ' SetFieldValue.
                        SetFieldValue(e.Field.Name, fieldValue)
                    End If

                Else

                    ' the field is also set when there are no validations
                    SetFieldValue(e.Field.Name, fieldValue)
                End If

                ' Listeners get the final value after the case and format changes have been
                ' applied.
                Me.FormFieldEndEdit(e.Field.Name, fieldValue)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try

        Trace.WriteLine("leaving pdfPageView_FieldEndEdit...")
    End Sub

    ''' <summary>
    ''' Programatically set focus to a particular field by key.
    ''' </summary>
    ''' <param name="_fieldKey"></param>
    Public Sub SetFormFieldFocus(ByVal _fieldKey As String)
        Dim _field As Forms.PDFField = Me.pdfView4NetDisplay.Document.Form.Fields(_fieldKey)
        If Not _field Is Nothing Then

            Trace.WriteLine("widgets = " & _field.Widgets.Count.ToString)
            ' Only the first widget receives focus, and an unknown key does nothing.
            Me.pdfView4NetDisplay.ActivateFieldWidget(_field.Widgets(0))

        End If
    End Sub

End Class
