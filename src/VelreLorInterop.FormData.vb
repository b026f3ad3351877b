' Fills and saves the tax-form PDF shown in this control while keeping two documents in step: the
' library document m_libraryDocument, whose text box fields are checked and set, and the viewer
' document behind pdfView4NetDisplay, which is displayed and saved. SetFieldText is the common
' write path. The voucher, W-4 and duplication routines read field names from XML mapping files
' under the given path, call SetFieldText, and then write the same value straight to the viewer
' field. Every public routine catches its own exceptions and reports them in a message box titled
' _errorMessageTitle instead of rethrowing.
Imports Microsoft.Win32
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
Imports System.Windows
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports O2S.Components.PDFView4NET
Imports O2S.Components.PDFView4NET.Printing
Imports O2S.Components.PDFRender4NET
Imports O2S.Components.PDF4NET.Annotations
Imports O2S.Components.PDF4NET
Imports System.Xml.Linq
Imports System.Linq
Imports O2S.Components.PDF4NET.Forms

Partial Public Class VelreLorInterop
Inherits UserControl

#Region "Variables"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Builds the list of distinct text box field names in the displayed document, in order of
    ''' first appearance, and skips every other field type. The list is also stored in the shared
    ''' _pdfFieldsList field, so later readers of that field see the latest result.
    ''' </summary>
    Private Function GetPDFFieldList() As IList
        Try
            Dim _pdfDisplayDocument As O2S.Components.PDFView4NET.PDFDocument = DisplayDocument

            Trace.WriteLine("entering GetPDFFieldList...")
            '' Iterate on fields and add TextBoxField names to list
            _pdfFieldsList = New List(Of String)
            ' With no document loaded the result is a new, empty list.
            If (Not _pdfDisplayDocument Is Nothing) Then
                For _fieldIndex = 0 To _pdfDisplayDocument.Form.Fields.Count - 1
                    If _pdfDisplayDocument.Form.Fields(_fieldIndex).Type = O2S.Components.PDFView4NET.Forms.PDFFieldType.TextBox Then
                        ' Contains keeps a name that occurs more than once in the field collection
                        ' in the list only once.
                        If Not _pdfFieldsList.Contains(_pdfDisplayDocument.Form.Fields(_fieldIndex).Name) Then
                            _pdfFieldsList.Add(_pdfDisplayDocument.Form.Fields(_fieldIndex).Name)
                        End If
                    End If
                Next
            End If

        Catch _ex As Exception
            ' On failure the message is shown and whatever _pdfFieldsList holds at that point is
            ' still returned, so the list may be only partly filled.
            MsgBox(_ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
        Return _pdfFieldsList
    End Function

    ''' <summary>
    ''' Formats and validates a text box value, then writes it to the library field named _fieldKey
    ''' and to the matching viewer field or its numbered copies, and finally raises
    ''' FieldValueChange. The key is treated as a prefix plus one final character.
    ''' </summary>
    Public Sub SetFieldText(ByVal _fieldKey As String, ByVal _fieldValue As String)
        Dim _pdfTextBoxField As O2S.Components.PDF4NET.Forms.PDFField = Nothing
        Dim groupField As List(Of O2S.Components.PDF4NET.Forms.PDFField) = m_libraryDocument.Form.Fields.ToList
        ' Dropping the last character forms the search prefix, for example "Amount1" gives
        ' "Amount".
        Dim fieldNameSearchStr As String = _fieldKey.Substring(0, _fieldKey.Length - 1)

        ' Collects the library fields for which IsFieldCopy accepts the name against that prefix.
        ' The count decides below whether one viewer field or a numbered series is written.
        Dim groupingFieldForTextBox As List(Of O2S.Components.PDF4NET.Forms.PDFField) = (From fld In groupField Where IsFieldCopy(fld.Name, fieldNameSearchStr)).ToList()

        Trace.WriteLine($"entering SetFieldText(""{_fieldKey}"",""{_fieldValue}"")...")
        Try
            ' A key that names no field, or names a field that is not a text box, ends in the
            ' Catch below, which shows the error without writing any value.
            _pdfTextBoxField = CType(m_libraryDocument.Form.Fields(_fieldKey), PDFTextBoxField)
            If (Not _pdfTextBoxField Is Nothing) Then
                If _pdfTextBoxField.Type = O2S.Components.PDF4NET.Forms.PDFFieldType.TextBox Then
                    Dim _textBoxField As PDFTextBoxField = DirectCast(_pdfTextBoxField, PDFTextBoxField)
                    ' An unchanged value is left alone: no formatting, validation, viewer write or
                    ' FieldValueChange happens.
                    If (_textBoxField.Value <> _fieldValue) Then
                        ' The formatted value, not the raw input, is what gets validated and
                        ' written.
                        _fieldValue = FormatPDFValue(_fieldKey, _fieldValue)
                        Dim fieldvalidate As Boolean = ValidateField(_fieldKey, _fieldValue)
                        If fieldvalidate Then
                            ' When more than one field is named the prefix and a digit, the value
                            ' goes to every view field named prefix plus 1 up to the match count.
                            ' The copies must therefore be numbered from 1 with no gaps.
                            If groupingFieldForTextBox.Count > 1 Then
                                ' Worked case: key "Amount1" with three matching copies writes the
                                ' value to viewer fields "Amount1", "Amount2" and "Amount3". The
                                ' library field itself is set again on each pass with the same
                                ' value.
                                For i = 1 To groupingFieldForTextBox.Count
                                    _textBoxField.Value = Nothing
                                    _textBoxField.Value = _fieldValue
                                    _textBoxField.Text = _fieldValue
                                    pdfView4NetDisplay.Document.Form.Fields(fieldNameSearchStr + i.ToString).Value = _fieldValue
                                Next
                                ' FieldValueChange is raised once, for the original key, after all
                                ' copies are written. The default value is cleared afterwards.
                                FieldValueChange(True, _fieldKey)
                                _textBoxField.DefaultValue = Nothing
                            Else
                                _textBoxField.Value = Nothing
                                _textBoxField.Value = _fieldValue
                                _textBoxField.Text = _fieldValue
                                pdfView4NetDisplay.Document.Form.Fields(_fieldKey).Value = _fieldValue
                                FieldValueChange(True, _fieldKey)
                                _textBoxField.DefaultValue = Nothing
                            End If
                        Else
                            ' A value that fails validation blanks only the viewer field for the
                            ' key. The library field keeps its old value and the numbered copies
                            ' are not touched.
                            pdfView4NetDisplay.Document.Form.Fields(_fieldKey).Value = String.Empty
                            FieldValueChange(True, _fieldKey)
                            MsgBox(invalidFieldError, MsgBoxStyle.Exclamation, _errorMessageTitle)

                        End If
                    End If
                End If
            End If
        Catch _ex As Exception
            _pdfTextBoxField = Nothing
            MsgBox(_ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
        Trace.WriteLine($"leaving SetFieldText...")

    End Sub

    ''' <summary>
    ''' Locks or unlocks the spouse name and SSN fields of the 1040-ES form by filing status. Status
    ''' 1 sets them to Block and makes the four numbered copies, suffixes _1 to _4, read-only. Any
    ''' other status sets them to Fill and makes the copies editable.
    ''' </summary>
    Public Sub Set1040ES_FilingStatus(ByVal filingStatus As String)
        Try
            Trace.WriteLine($"entering Set1040ES_FilingStatus...")
            ' The string parameter is compared with the number 1, so VB converts it first. "1" and
            ' "1.0" both select this branch, and a non-numeric string raises a conversion error
            ' that ends in the message box.
            If filingStatus = 1 Then
                SetFieldVisibilityStatus("1040ESSpouseFirstName", PDFFillFields.Block)
                SetFieldVisibilityStatus("1040ESSpouseLastName", PDFFillFields.Block)
                SetFieldVisibilityStatus("1040ESSpouseSSN", PDFFillFields.Block)
                ' All four copies must exist. The first missing one stops the loop with an
                ' exception, and copies already changed stay changed.
                For index As Integer = 1 To 4
                    pdfView4NetDisplay.Document.Form.Fields("1040ESSpouseFirstName_" + index.ToString).ReadOnly = True
                    pdfView4NetDisplay.Document.Form.Fields("1040ESSpouseLastName_" + index.ToString).ReadOnly = True
                    pdfView4NetDisplay.Document.Form.Fields("1040ESSpouseSSN_" + index.ToString).ReadOnly = True

                Next
            Else
                SetFieldVisibilityStatus("1040ESSpouseFirstName", PDFFillFields.Fill)
                SetFieldVisibilityStatus("1040ESSpouseLastName", PDFFillFields.Fill)
                SetFieldVisibilityStatus("1040ESSpouseSSN", PDFFillFields.Fill)
                For index As Integer = 1 To 4
                    pdfView4NetDisplay.Document.Form.Fields("1040ESSpouseFirstName_" + index.ToString).ReadOnly = False
                    pdfView4NetDisplay.Document.Form.Fields("1040ESSpouseLastName_" + index.ToString).ReadOnly = False
                    pdfView4NetDisplay.Document.Form.Fields("1040ESSpouseSSN_" + index.ToString).ReadOnly = False
                Next
            End If
        Catch _ex As Exception
            MsgBox(_ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the viewer document as tempFileName inside tempFilePath. For the 1040ES, 1041ES and W4
    ''' forms, field highlighting is turned off for the save and turned back on afterwards. Nothing
    ''' is saved when the folder does not exist.
    ''' </summary>
    Public Sub SaveTempPDFDocument(tempFilePath As String, tempFileName As String)
        Try
            Trace.WriteLine($"entering SaveTempPDFDocument...")
            If Directory.Exists(tempFilePath) Then
                Dim _combinePath As String = Path.Combine(tempFilePath, tempFileName)
                ' Only an upper-case ".PDF" is stripped. "1040ES.PDF" selects the 1040ES case,
                ' while "1040ES.pdf" matches no case and highlighting is left as it is.
                Dim _tempFileName As String = tempFileName.Replace(".PDF", "")
                Select Case _tempFileName
                    Case "1040ES"
                        ' Setting highlighting to Empty before saving keeps the highlight
                        ' colouring out of the written file.
                        HighlightPDFFormFields(_pgmdirPath, ITPForms.ES1040, PDFFillFields.Empty)
                    Case "1041ES"
                        HighlightPDFFormFields(_pgmdirPath, ITPForms.ES1041, PDFFillFields.Empty)
                    Case "W4"
                        HighlightPDFFormFields(_pgmdirPath, ITPForms.W4, PDFFillFields.Empty)
                End Select
                Dim _fileStream As FileStream
                ' FileMode.Create truncates an existing file of the same name.
                _fileStream = New FileStream(_combinePath, FileMode.Create)
                Try
                    pdfView4NetDisplay.Document.Save(_fileStream)
                Finally
                    ' The Finally block closes the stream and restores Fill highlighting even when
                    ' Save throws, so the on-screen form is not left unhighlighted. The exception
                    ' then reaches the outer Catch.
                    _fileStream.Close()
                    _fileStream.Dispose()
                    Select Case tempFileName.Replace(".PDF", "")
                        Case "1040ES"
                            HighlightPDFFormFields(_pgmdirPath, ITPForms.ES1040, PDFFillFields.Fill)
                        Case "1041ES"
                            HighlightPDFFormFields(_pgmdirPath, ITPForms.ES1041, PDFFillFields.Fill)
                        Case "W4"
                            HighlightPDFFormFields(_pgmdirPath, ITPForms.W4, PDFFillFields.Fill)
                    End Select
                End Try
            Else
                MsgBox("Unable to save the pdf", MsgBoxStyle.Exclamation, _errorMessageTitle)
            End If
        Catch _ex As Exception
            MsgBox(_ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try

    End Sub

    ''' <summary>
    ''' Splits up to four payment amounts into dollar and cent text and writes them to the Dollars
    ''' and Cents fields of vouchers 1 to 4. The field names come from the voucher XML at path plus
    ''' ES1040_XMLPath. Filing status 5 or 6 uses the PaymentVocher_1041ES section, and any other
    ''' status uses the PaymentVocher_1040ES section.
    ''' </summary>
    Public Sub SetPaymentVoucherAmount(path As String, filingStatus As Integer, Payment1 As String, Payment2 As String, Payment3 As String, Payment4 As String)
        Dim calculated_Dollars1 As String = String.Empty
        Dim calculated_Dollars2 As String = String.Empty
        Dim calculated_Dollars3 As String = String.Empty
        Dim calculated_Dollars4 As String = String.Empty
        Dim calculated_cent1 As String = String.Empty
        Dim calculated_cent2 As String = String.Empty
        Dim calculated_cent3 As String = String.Empty
        Dim calculated_cent4 As String = String.Empty
        Dim splitData() As String

        Trace.WriteLine($"entering SetPaymentVoucherAmount...")
        Try
            Dim _pdfDocument As O2S.Components.PDFView4NET.PDFDocument = pdfView4NetDisplay.Document
            ' In VB an empty string equals Nothing, so a Nothing or empty payment leaves both its
            ' dollar and cent text empty. Those empty strings are still written to that voucher's
            ' fields below.
            If Payment1 <> Nothing Then
                If Payment1.Contains(".") Then
                    ' Worked case: "1250.5" gives "$ 1250" and cents "5", while "300" gives "$
                    ' 300" and "00". Cents are the text between the first and second dot, taken as
                    ' is with no padding or rounding.
                    splitData = Payment1.Split(".")
                    calculated_Dollars1 = "$ " + splitData(0)
                    calculated_cent1 = splitData(1)
                Else
                    calculated_Dollars1 = "$ " + Payment1
                    calculated_cent1 = "00"
                End If
            End If

            If Payment2 <> Nothing Then
                If Payment2.Contains(".") Then
                    splitData = Payment2.Split(".")
                    calculated_Dollars2 = "$ " + splitData(0)
                    calculated_cent2 = splitData(1)
                Else
                    calculated_Dollars2 = "$ " + Payment2
                    calculated_cent2 = "00"
                End If
            End If

            If Payment3 <> Nothing Then
                If Payment3.Contains(".") Then
                    splitData = Payment3.Split(".")
                    calculated_Dollars3 = "$ " + splitData(0)
                    calculated_cent3 = splitData(1)
                Else
                    calculated_Dollars3 = "$ " + Payment3
                    calculated_cent3 = "00"
                End If
            End If

            If Payment4 <> Nothing Then
                If Payment4.Contains(".") Then
                    splitData = Payment4.Split(".")
                    calculated_Dollars4 = "$ " + splitData(0)
                    calculated_cent4 = splitData(1)
                Else
                    calculated_Dollars4 = "$ " + Payment4
                    calculated_cent4 = "00"
                End If
            End If
            Dim _document As XDocument = XDocument.Load(path & ES1040_XMLPath)

            Dim doc As IEnumerable(Of XElement) = Nothing

            If (filingStatus = 5 Or filingStatus = 6) Then
                doc = From Vouchers In _document.Descendants("PaymentVocher_1041ES").Descendants("Voucher")
            Else
                doc = From Vouchers In _document.Descendants("PaymentVocher_1040ES").Descendants("Voucher")
            End If
            For Each vouchers In doc
                ' CStr of an element yields its text, so the first descendant of each Voucher
                ' element must hold the voucher ID "1" to "4". Any other ID writes nothing for
                ' that voucher.
                Dim voucherID = CStr((From voucher In vouchers.Descendants
                                      Select voucher).First)
                ' Each Dollars or Cents element holds the name of the PDF field to fill. All other
                ' descendants, the ID among them, are passed over.
                For Each voucher In vouchers.Descendants
                    Dim fieldName As String = voucher.Value.ToString
                    If voucher.Name.ToString = "Dollars" Then
                        Select Case voucherID
                            Case "1"
                                SetFieldText(fieldName, calculated_Dollars1)
                                ' After SetFieldText the viewer field is also assigned directly.
                                ' It therefore gets the unformatted amount even when SetFieldText
                                ' formatted the value, skipped it as unchanged, or blanked the
                                ' field after failed validation.
                                _pdfDocument.Form.Fields(voucher.Value.ToString).Value = calculated_Dollars1
                            Case "2"
                                SetFieldText(fieldName, calculated_Dollars2)
                                _pdfDocument.Form.Fields(voucher.Value.ToString).Value = calculated_Dollars2
                            Case "3"
                                SetFieldText(fieldName, calculated_Dollars3)
                                _pdfDocument.Form.Fields(voucher.Value.ToString).Value = calculated_Dollars3
                            Case "4"
                                SetFieldText(fieldName, calculated_Dollars4)
                                _pdfDocument.Form.Fields(voucher.Value.ToString).Value = calculated_Dollars4
                        End Select
                    ElseIf voucher.Name.ToString = "Cents" Then
                        Select Case voucherID
                            Case "1"
                                SetFieldText(fieldName, calculated_cent1)
                                _pdfDocument.Form.Fields(voucher.Value.ToString).Value = calculated_cent1
                            Case "2"
                                SetFieldText(fieldName, calculated_cent2)
                                _pdfDocument.Form.Fields(voucher.Value.ToString).Value = calculated_cent2
                            Case "3"
                                SetFieldText(fieldName, calculated_cent3)
                                _pdfDocument.Form.Fields(voucher.Value.ToString).Value = calculated_cent3
                            Case "4"
                                SetFieldText(fieldName, calculated_cent4)
                                _pdfDocument.Form.Fields(voucher.Value.ToString).Value = calculated_cent4
                        End Select
                    End If

                Next
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
    End Sub

    ''' <summary>
    ''' Writes taxpayer and spouse allowances and additional withholding to the W-4 fields of the
    ''' year chosen by W4_Year. The value must be exactly "CurrentYear" or "FutureYear", and any
    ''' other value changes nothing. Each value goes through SetFieldText and is then assigned to
    ''' the viewer field directly.
    ''' </summary>
    Public Sub SetW4Data(ByVal W4_Year As String, ByVal TP_ALLOWANCES As String, ByVal TP_ADDITIONAL_WITHHOLDING As String, ByVal SP_ALLOWANCES As String, ByVal SP_ADDITIONAL_WITHHOLDING As String)
        Dim _pdfDocument As O2S.Components.PDFView4NET.PDFDocument = pdfView4NetDisplay.Document
        Trace.WriteLine($"entering SetW4Data...")
        Try
            If W4_Year = "CurrentYear" Then
                SetFieldText("taxpayerTotalAllowances_CurrentYear", TP_ALLOWANCES)
                _pdfDocument.Form.Fields("taxpayerTotalAllowances_CurrentYear").Value = TP_ALLOWANCES
                SetFieldText("taxpayerAdditionalAmount_CurrentYear", TP_ADDITIONAL_WITHHOLDING)
                _pdfDocument.Form.Fields("taxpayerAdditionalAmount_CurrentYear").Value = TP_ADDITIONAL_WITHHOLDING
                SetFieldText("spouseTotalAllowances_CurrentYear", SP_ALLOWANCES)
                _pdfDocument.Form.Fields("spouseTotalAllowances_CurrentYear").Value = SP_ALLOWANCES
                SetFieldText("spouseAdditionalAmount_CurrentYear", SP_ADDITIONAL_WITHHOLDING)
                _pdfDocument.Form.Fields("spouseAdditionalAmount_CurrentYear").Value = SP_ADDITIONAL_WITHHOLDING
            ElseIf W4_Year = "FutureYear" Then
                SetFieldText("taxpayerTotalAllowances_FutureYear", TP_ALLOWANCES)
                _pdfDocument.Form.Fields("taxpayerTotalAllowances_FutureYear").Value = TP_ALLOWANCES
                SetFieldText("taxpayerAdditionalAmount_FutureYear", TP_ADDITIONAL_WITHHOLDING)
                _pdfDocument.Form.Fields("taxpayerAdditionalAmount_FutureYear").Value = TP_ADDITIONAL_WITHHOLDING
                SetFieldText("spouseTotalAllowances_FutureYear", SP_ALLOWANCES)
                _pdfDocument.Form.Fields("spouseTotalAllowances_FutureYear").Value = SP_ALLOWANCES
                SetFieldText("spouseAdditionalAmount_FutureYear", SP_ADDITIONAL_WITHHOLDING)
                _pdfDocument.Form.Fields("spouseAdditionalAmount_FutureYear").Value = SP_ADDITIONAL_WITHHOLDING
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
        Trace.WriteLine($"leaving SetW4Data...")
    End Sub
    ''' <summary>
    ''' Copies the non-amount fields of the last voucher in the chosen section to every voucher
    ''' whose VoucherID is not "4", reading each source value from the library document. Dollars,
    ''' Cents and VoucherID elements are excluded, so amounts stay per voucher.
    ''' </summary>
    Public Sub DuplicateVoucherData(ByVal Path As String, ByVal voucherName As String)
        Trace.WriteLine($"entering DuplicateVoucherData...")
        Dim _document As XDocument = Nothing
        Try
            _document = XDocument.Load(Path + ES1040_XMLPath)
            Dim doc As IEnumerable(Of XElement) = Nothing
            ' The name must match one of these two strings exactly. Otherwise doc stays Nothing,
            ' the loop below raises an exception, and the only result is the message box.
            If voucherName = "1040-ES Payment Vouchers" Then
                doc = From Vouchers In _document.Descendants("PaymentVocher_1040ES").Descendants("Voucher")
            ElseIf voucherName = "1041-ES Payment Vouchers" Then
                doc = From Vouchers In _document.Descendants("PaymentVocher_1041ES").Descendants("Voucher")
            End If

            For Each vouchers In doc
                ' The Value axis property gives the text of the first VoucherID child, or Nothing
                ' when there is none; Nothing still passes the test below.
                Dim voucherID = (From voucher As XElement In vouchers.Descendants("VoucherID") Select voucher).Value

                If voucherID <> "4" Then
                    ' The source is the last Voucher element in document order, re-read from the
                    ' query on each pass, and not necessarily the one whose ID is "4".
                    Dim lastVoucher As XElement = (From pymntVce As XElement In doc Select pymntVce).Last
                    For Each voucher In vouchers.Descendants
                        If voucher.Name.ToString <> "VoucherID" AndAlso voucher.Name.ToString <> "Dollars" AndAlso voucher.Name.ToString <> "Cents" Then
                            ' Element names pair the two vouchers. The element with the same name
                            ' in the last voucher supplies the source field name, and this
                            ' voucher's element supplies the target. A name missing from the last
                            ' voucher gives Nothing as the source field name.
                            Dim sourceFieldName As String = CType(lastVoucher.Element(voucher.Name.ToString), String)
                            Dim fieldName As String = voucher.Value.ToString
                            ' The copied value is read from m_libraryDocument, the document that
                            ' SetFieldText checks and updates.
                            Dim textValue As String = m_libraryDocument.Form.Fields(sourceFieldName).Value.ToString
                            SetFieldText(fieldName, textValue)
                            Dim pdfDoc As O2S.Components.PDFView4NET.PDFDocument = pdfView4NetDisplay.Document
                            pdfDoc.Form.Fields(fieldName).Value = textValue
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
        Trace.WriteLine($"leaving DuplicateVoucherData...")
    End Sub
    ''' <summary>
    ''' Copies taxpayer details (fullYear True) or spouse details (False) from the first Year
    ''' element of the W4_ mapping section to every other Year element whose YearSelected is not
    ''' "CurrentYear". Filing status, allowances, additional amount and YearSelected are excluded,
    ''' so only the remaining fields are mirrored.
    ''' </summary>
    Public Sub Duplicate_W4TaxPayer(path As String, fullYear As Boolean)
        Trace.WriteLine($"entering Duplicate_W4TaxPayer...")
        Dim _doc As XDocument = Nothing
        Dim prefixStr As String
        If fullYear = True Then
            prefixStr = "TaxPayer"
        Else
            prefixStr = "Spouse"
        End If
        Try
            ' A missing mapping file is only traced: nothing is changed and no message is shown.
            If Not (File.Exists(path & W4_XMLPath)) Then
                Trace.WriteLine(W4_XMLPath & " not found, or does not exist.")
            Else
                _doc = XDocument.Load(path & W4_XMLPath)
                ' Element names are case-sensitive, so the section read is exactly "W4_TaxPayer"
                ' or "W4_Spouse".
                Dim docW4 = From W4Selectyear In _doc.Descendants("W4_" + prefixStr).Descendants("Year")

                For Each taxPayerYear In docW4
                    ' Each Year element must have a YearSelected child, because First raises an
                    ' exception otherwise.
                    Dim yearSelected = CStr((From year In taxPayerYear.Descendants("YearSelected") Select year).First)
                    If yearSelected <> "CurrentYear" Then
                        ' The source is the first Year element in document order, whatever its
                        ' YearSelected says.
                        Dim firstYear As XElement = (From txY In docW4 Select txY).First
                        For Each year As XElement In taxPayerYear.Descendants
                            If year.Name.ToString <> prefixStr + "_Single" AndAlso year.Name.ToString <> prefixStr + "_Married" AndAlso year.Name.ToString <> prefixStr + "_MarriedSingleRate" AndAlso year.Name.ToString <> prefixStr + "_TotalAllowances" AndAlso year.Name.ToString <> prefixStr + "_AdditionalAmount" AndAlso year.Name.ToString <> "YearSelected" Then
                                ' As with the vouchers, the element of the same name in the source
                                ' year names the field to read, and this year's element names the
                                ' field to write.
                                Dim sourceFieldName As String = CType(firstYear.Element(year.Name.ToString), String)
                                Dim fieldName As String = year.Value.ToString
                                Dim fieldValue As String = m_libraryDocument.Form.Fields(sourceFieldName).Value.ToString
                                SetFieldText(fieldName, fieldValue)
                                Dim pdfdocument As O2S.Components.PDFView4NET.PDFDocument = pdfView4NetDisplay.Document
                                pdfdocument.Form.Fields(fieldName).Value = fieldValue
                            End If
                        Next
                    End If
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
        Trace.WriteLine($"leaving Duplicate_W4TaxPayer...")
    End Sub

#End Region

End Class
