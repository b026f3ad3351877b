' Reads, writes, formats and checks form fields of the document shown in pdfView4NetDisplay,
' looking each field up by key through Document.Form.Fields. Text boxes and check boxes are set
' and read one key at a time. SetFieldValue can also fill a numbered group of copies, and CopyData
' pairs the fields of two pages and pushes values through SetFieldValue and SetCheckBoxValue. The
' Extract and Format functions turn raw text into grouped numbers or SSN, EIN and date patterns,
' and ValidateFieldValue reports problems and records the result in the shared _isValidField. Most
' methods catch errors and show them in a message box titled _errorMessageTitle, but CopyData and
' ManageFilingStatusFields let errors reach the caller.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Globalization
Imports O2S.Components.PDFView4NET
Imports O2S.Components.PDFView4NET.Annotations
Imports O2S.Components.PDFView4NET.Forms


Partial Public Class VelreLorInterop
    Inherits System.Windows.Forms.UserControl


#Region "Variables"

#End Region

    ''' <summary>
    ''' Writes a text value to one text box, or to every copy in its numbered group when more than
    ''' one copy exists. Errors are shown in a message box and never rethrown, so callers cannot
    ''' tell whether the write happened.
    ''' </summary>
    Public Sub SetFieldValue(ByVal _fieldKey As String, ByVal _fieldValue As String)
        Dim fieldNode As PDFField = Nothing
        Trace.WriteLine("entering SetFieldValue...")

        Try
            ' Every field in the form is listed here so the group filter can see keys from all
            ' pages.
            Dim _fields = pdfView4NetDisplay.Document.Form.Fields.ToList()
            ' The key minus its last character names a group. Example: "SSN2" gives prefix "SSN",
            ' and with SSN1 to SSN3 present all three receive the value. Only keys as long as the
            ' given one that end in a digit belong to the group, and they must run 1 to Count with
            ' no gaps. An empty key makes Substring throw, which ends in the message box.
            Dim fieldKeyPrefix = _fieldKey.Substring(0, _fieldKey.Length - 1)
            Dim _filerFields = _fields.Where(Function(x) IsFieldCopy(x.Key, fieldKeyPrefix)).ToList() 'retrieve the numbered filer fields with same starting key

            ' A field that is not a PDFTextBoxField makes the cast throw, so the message box shows
            ' the cast error rather than skipping the field.
            fieldNode = CType(pdfView4NetDisplay.Document.Form.Fields(_fieldKey), PDFTextBoxField)
            If fieldNode IsNot Nothing Then
                If fieldNode.Type = O2S.Components.PDFView4NET.Forms.PDFFieldType.TextBox Then

                    ' A group of one, or no group at all, goes to the single-field branch below.
                    ' Example: a key "SSN2" matching SSN1 to SSN3 gives Count 3, and the loop
                    ' writes SSN1, SSN2 and SSN3.
                    If _filerFields.Count > 1 Then

                        ' Each pass rewrites the same fieldNode with the same value, so only the
                        ' indexed lookup differs from pass to pass.
                        For i = 1 To _filerFields.Count
                            With CType(fieldNode, PDFTextBoxField)
                                .Value = Nothing
                                .Value = _fieldValue
                                .Text = _fieldValue
                                pdfView4NetDisplay.Document.Form.Fields(fieldKeyPrefix & i.ToString).Value = _fieldValue
                                .DefaultValue = Nothing
                            End With


                        Next
                    Else
                        ' The value is written both through the typed node and through a fresh
                        ' lookup by key, and DefaultValue is cleared in both branches.
                        With CType(fieldNode, PDFTextBoxField)
                            .Value = Nothing
                            .Value = _fieldValue
                            .Text = _fieldValue
                            pdfView4NetDisplay.Document.Form.Fields(_fieldKey).Value = _fieldValue
                            .DefaultValue = Nothing
                        End With

                    End If


                End If
            End If
        Catch ex As Exception
            ' fieldNode is local, so clearing it has no effect outside this method.
            fieldNode = Nothing
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the value of a text box as a string, or Nothing when the lookup yields Nothing or
    ''' any error occurs. On error a message box appears before the Nothing is returned.
    ''' </summary>
    Public Function GetFieldValue(ByVal fieldKey As String) As String
        GetFieldValue = Nothing
        Try
            Dim fieldNode As PDFField = Nothing
            ' A key naming a check box or other non-text field makes this cast throw, which shows
            ' a message box and returns Nothing.
            fieldNode = CType(pdfView4NetDisplay.Document.Form.Fields(fieldKey), PDFTextBoxField)
            If Not fieldNode Is Nothing Then
                If fieldNode.Type = O2S.Components.PDFView4NET.Forms.PDFFieldType.TextBox Then
                    GetFieldValue = CStr(fieldNode.Value)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try

    End Function

    ''' <summary>
    ''' Sets the checked state of a check box. When the lookup yields Nothing, nothing happens and
    ''' no message appears.
    ''' </summary>
    Public Sub SetCheckBox(ByVal _fieldKey As String, ByVal _fieldValue As Boolean)
        Trace.WriteLine("entering SetCheckBox...")
        Try
            Trace.WriteLine(String.Format("setting key = ""{0}"" with value = ""{1}"")", _fieldKey, _fieldValue))

            '
            ' - Retrieve CheckBox field value from the PDF Document by Key.
            '
            Dim fieldNode As PDFField = CType(pdfView4NetDisplay.Document.Form.Fields(_fieldKey), PDFCheckBoxField)
            Dim checkBoxField As PDFCheckBoxField = CType(fieldNode, PDFCheckBoxField)
            ' The type test runs only after the cast on the line above, so a field of another
            ' class has already thrown by then.
            If Not fieldNode Is Nothing Then
                If fieldNode.Type = O2S.Components.PDFView4NET.Forms.PDFFieldType.CheckBox Then
                    '
                    ' - Check Mark the CheckBox field.
                    '
                    checkBoxField.Checked = _fieldValue
                End If
            End If
        Catch ex As Exception
            '
            ' - Show Exception Message.
            '
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the checked state of a check box. It returns False when the lookup yields Nothing,
    ''' and also after an error, because the function then ends without a Return and keeps the
    ''' default Boolean value.
    ''' </summary>
    Public Function GetCheckBoxValue(ByVal fieldKey As String) As Boolean
        Trace.WriteLine("entering GetCheckBoxValue...")
        Try
            Dim checkBoxValue As Boolean

            '
            ' - Retrieve CheckBox field value from the PDF Document by Key.
            '
            Dim fieldNode As PDFField = CType(pdfView4NetDisplay.Document.Form.Fields(fieldKey), PDFCheckBoxField)
            Dim checkBoxField As PDFCheckBoxField = CType(fieldNode, PDFCheckBoxField)
            If Not fieldNode Is Nothing Then
                If fieldNode.Type = O2S.Components.PDFView4NET.Forms.PDFFieldType.CheckBox Then
                    checkBoxValue = checkBoxField.Checked
                    Trace.WriteLine("[GetCheckBoxValue] checkbox value is " & checkBoxValue.ToString)
                Else
                    ' This message is reached only if the cast above succeeds while Type still
                    ' differs from CheckBox.
                    Throw New Exception("The form field specified is not a checkbox.")
                End If
            End If

            ' checkBoxValue starts as False, so a missing field also returns False.
            Return checkBoxValue
        Catch ex As Exception
            '
            ' - Show Exception Message.
            '
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
    End Function

    ''' <summary>
    ''' Unlike SetCheckBox, a missing field is reported, by the thrown exception below, instead of
    ''' being ignored.
    ''' </summary>
    Public Sub SetCheckBoxValue(ByVal _fieldKey As String, ByVal _fieldValue As Boolean)
        Trace.WriteLine(String.Format("entering SetCheckBoxValue for key = ""{0}"" having value =  ""{1}""...", _fieldKey, _fieldValue.ToString()))
        Try
            ' The untyped lookup lets the null test run before any cast.
            Dim fieldNode As PDFField = pdfView4NetDisplay.Document.Form.Fields(_fieldKey)
            If Not fieldNode Is Nothing Then
                ' The cast comes before the Type test, so a non-check-box field shows the cast
                ' error instead of the message below.
                Dim checkBoxField As PDFCheckBoxField = CType(fieldNode, PDFCheckBoxField)
                If fieldNode.Type = O2S.Components.PDFView4NET.Forms.PDFFieldType.CheckBox Then
                    checkBoxField.Checked = _fieldValue
                    Trace.WriteLine("[SetCheckBoxValue] checkbox value is " & checkBoxField.Checked.ToString)
                Else
                    Throw New Exception("The form field specified is not a checkbox.")
                End If
            Else
                ' Thrown only to reach the Catch, so the caller sees a message box, not an
                ' exception.
                Throw New Exception("The form field is not defined, or does not exist.")
            End If
        Catch ex As Exception
            '
            ' - Show Exception Message.
            '
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
    End Sub

    ''' <summary>
    ''' A copy in a group is named the group prefix and one digit, such as "1040ESClientSSN_3" for
    ''' the prefix "1040ESClientSSN_".
    ''' </summary>
    Private Function IsFieldCopy(ByVal fieldName As String, ByVal groupPrefix As String) As Boolean
        ' The length test runs first, and because a matching name has at least one character,
        ' Last() never sees an empty string. Example with prefix "SSN": "SSN4" passes, while
        ' "SSN12" (wrong length) and "SSNX" (not a digit) fail.
        Return fieldName.Length = groupPrefix.Length + 1 AndAlso fieldName.StartsWith(groupPrefix) AndAlso Char.IsDigit(fieldName.Last())
    End Function

    ''' <summary>
    ''' Keeps only digits and hyphens in their original order. Example: "SSN: 123-45-6789" gives
    ''' "123-45-6789". A Nothing value makes Where throw.
    ''' </summary>
    Public Function ExtractSSNFromString(ByVal value As String) As String
        Trace.WriteLine("entering ExtractSSNFromString...")
        ' The repeated "0" only duplicates an allowed character and changes nothing.
        Dim allowedChars As String = "01234567890-"
        Return New String(value.Where(Function(c) allowedChars.Contains(c)).ToArray())
    End Function

    ''' <summary>
    ''' Keeps only the digits 0 to 9. Example: "(555) 123" gives "555123", and text without digits
    ''' gives an empty string.
    ''' </summary>
    Public Function ExtractDigitsFromString(ByVal value As String) As String
        Trace.WriteLine("entering ExtractDigitsFromString...")
        Dim allowedChars As String = "01234567890"
        Return New String(value.Where(Function(c) allowedChars.Contains(c)).ToArray())
    End Function

    ''' <summary>
    ''' Keeps digits, dots and hyphens without checking their placement. Example: "-$1,234.50" gives
    ''' "-1234.50", but "1.2.3" passes through unchanged and later fails to parse.
    ''' </summary>
    Public Function ExtractNumbersFromString(ByVal value As String) As String
        Trace.WriteLine("entering ExtractNumbersFromString...")
        Dim allowedChars As String = "01234567890.-"
        Return New String(value.Where(Function(c) allowedChars.Contains(c)).ToArray())
    End Function



    ''' <summary>
    ''' used to format the form value of text based function field
    ''' </summary>
    Public Function FormatFormFieldValue(ByVal _fieldKey As String, _
                                          ByVal _fieldValue As String, ByVal _formatType As String) As String
        ' _fieldKey is only received. The result depends on _fieldValue and the _formatType name
        ' alone.
        Trace.WriteLine("entering FormatFormFieldValue...")

        ' The input comes back unchanged for an unknown format name, empty input, a cleaned value
        ' of the wrong length, or any parse error caught below.
        Dim formattedFieldValue As String = _fieldValue
        Dim rawValue As String = _fieldValue


        Try
            Select Case _formatType
                Case "DIGITS"
                    If Not String.IsNullOrEmpty(_fieldValue) Then
                        Dim number As String = ExtractDigitsFromString(_fieldValue) 'remove all characters
                        If Not String.IsNullOrEmpty(number) Then
                            Trace.WriteLine("DIGITS -> " & number)
                            ' Digits only, so the current-culture parse sees no separators.
                            ' Example: "1234567" gives "1,234,567".
                            formattedFieldValue = Double.Parse(number).ToString("N0", CultureInfo.InvariantCulture) 'add seperators
                        End If
                    End If

                Case "AMOUNT"
                    If Not String.IsNullOrEmpty(_fieldValue) Then
                        Dim number As String = ExtractNumbersFromString(_fieldValue) 'remove all characters except dot (.)
                        If Not String.IsNullOrEmpty(number) Then
                            Trace.WriteLine("AMOUNT -> " & number)
                            ' "N0" rounds to whole units. Example: "$1,234.56" becomes "1234.56"
                            ' and then "1,235". A stray hyphen inside the number, as in "12-34",
                            ' makes Parse throw.
                            formattedFieldValue = Double.Parse(number, CultureInfo.InvariantCulture).ToString("N0", CultureInfo.InvariantCulture) 'remove + add seperators

                        End If
                    End If

                Case "AMOUNTWITHCENTS"
                    If Not String.IsNullOrEmpty(_fieldValue) Then
                        Dim number As String = ExtractNumbersFromString(_fieldValue)
                        If Not String.IsNullOrEmpty(number) Then
                            Trace.WriteLine("DECIMAL -> " & number)
                            ' "N" keeps two decimals with invariant separators. Example: "1234.5"
                            ' gives "1,234.50". The DECIMAL case below produces the same result.
                            formattedFieldValue = Double.Parse(number, CultureInfo.InvariantCulture).ToString("N", CultureInfo.InvariantCulture)
                        End If
                    End If

                Case "DECIMAL"
                    If Not String.IsNullOrEmpty(_fieldValue) Then
                        Dim number As String = ExtractNumbersFromString(_fieldValue) 'remove all characters but dot (.)
                        If Not String.IsNullOrEmpty(number) Then
                            Trace.WriteLine("DECIMAL -> " & number)
                            formattedFieldValue = Double.Parse(number, CultureInfo.InvariantCulture).ToString("N", CultureInfo.InvariantCulture) 'remove + add seperators
                        End If
                    End If

                Case "CURRENCY"
                    If Not String.IsNullOrEmpty(_fieldValue) Then
                        ' The VB runtime parses the text as a number and formats it with the
                        ' current culture's currency symbol: two decimals, a leading zero,
                        ' parentheses for negatives and no digit grouping. Example in en-US:
                        ' "1234.5" gives "$1234.50" and "-3" gives "($3.00)". Non-numeric text
                        ' throws and shows a message box.
                        formattedFieldValue = FormatCurrency(_fieldValue, 2, TriState.True, TriState.True, TriState.False) 'add currency symbol
                    End If

                Case "DATEDIGITSONLY"
                    If Not String.IsNullOrEmpty(_fieldValue) Then
                        rawValue = ExtractDigitsFromString(_fieldValue)
                        ' Extra digits are cut from the end, so only the first eight are used.
                        If rawValue.Length > 8 Then rawValue = rawValue.Substring(0, 8)
                        If rawValue.Length = 8 Then
                            ' Split 2, 2 and 4. Example: "12345678" gives "12/34/5678". Fewer than
                            ' eight digits return the original, not the stripped digits.
                            rawValue = String.Format("{0}/{1}/{2}", rawValue.Substring(0, 2), rawValue.Substring(2, 2), rawValue.Substring(4))
                            formattedFieldValue = rawValue
                        End If
                    End If

                Case "SSNDIGITSONLY"
                    If Not String.IsNullOrEmpty(_fieldValue) Then
                        rawValue = ExtractDigitsFromString(_fieldValue)
                        If rawValue.Length > 9 Then rawValue = rawValue.Substring(0, 9)
                        ' Example: "123 45 6789" strips to "123456789" and becomes "123-45-6789".
                        ' The SSN case below does exactly the same.
                        If rawValue.Length = 9 Then
                            rawValue = String.Format("{0}-{1}-{2}", rawValue.Substring(0, 3), rawValue.Substring(3, 2), rawValue.Substring(5))
                            formattedFieldValue = rawValue
                        End If
                    End If

                Case "SSN" ' xxx-xx-xxxx
                    If Not String.IsNullOrEmpty(_fieldValue) Then
                        rawValue = ExtractDigitsFromString(_fieldValue)
                        If rawValue.Length > 9 Then rawValue = rawValue.Substring(0, 9)
                        If rawValue.Length = 9 Then
                            rawValue = String.Format("{0}-{1}-{2}", rawValue.Substring(0, 3), rawValue.Substring(3, 2), rawValue.Substring(5))
                            formattedFieldValue = rawValue
                        End If
                    End If

                Case "EINDIGITSONLY"
                    If Not String.IsNullOrEmpty(_fieldValue) Then
                        rawValue = ExtractDigitsFromString(_fieldValue)
                        If rawValue.Length > 9 Then rawValue = rawValue.Substring(0, 9)
                        If rawValue.Length = 9 Then
                            ' Split 2 and 7. Example: "123456789" gives "12-3456789", and the EIN
                            ' case below matches it.
                            rawValue = String.Format("{0}-{1}", rawValue.Substring(0, 2), rawValue.Substring(2))
                            formattedFieldValue = rawValue
                        End If
                    End If
                Case "EIN" 'xx-xxxxxxx
                    If Not String.IsNullOrEmpty(_fieldValue) Then
                        rawValue = ExtractDigitsFromString(_fieldValue)
                        If rawValue.Length > 9 Then rawValue = rawValue.Substring(0, 9)
                        If rawValue.Length = 9 Then
                            rawValue = String.Format("{0}-{1}", rawValue.Substring(0, 2), rawValue.Substring(2))
                            formattedFieldValue = rawValue
                        End If
                    End If

            End Select

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
        Return formattedFieldValue

    End Function



    ''' <summary>
    ''' Only hyphens are removed before the length test, so spaces or other characters still count
    ''' toward the nine. A Nothing value throws inside the Try and returns Nothing after the message
    ''' box.
    ''' </summary>
    Public Function FormatFieldValue(ByVal _fieldKey As String, ByVal _fieldValue As String, formatAs As PDFFormatField) As String

        Dim formattedFieldValue As String = _fieldValue

        Trace.WriteLine(String.Format("entering FormatFieldValue(""{0}"", ""{1}"")...", _fieldKey, _fieldValue))
        Try
            Select Case formatAs
                Case PDFFormatField.SSNFormat

                    If _fieldValue.Contains("-") Then _fieldValue = _fieldValue.Replace("-", "")
                    If _fieldValue.Length > 9 Then _fieldValue = _fieldValue.Substring(0, 9)
                    If _fieldValue.Length = 9 Then
                        ' The result is also kept in _formattedFieldValue, which is declared
                        ' outside this method and so outlives the call. Example: "12-345-6789"
                        ' gives "123456789" and then "123-45-6789".
                        _formattedFieldValue = String.Format("{0}-{1}-{2}", _fieldValue.Substring(0, 3), _fieldValue.Substring(3, 2), _fieldValue.Substring(5))
                        formattedFieldValue = _formattedFieldValue
                        Exit Try
                    End If

                Case PDFFormatField.EIDFormat, PDFFormatField.EINFormat

                    If _fieldValue.Contains("-") Then _fieldValue = _fieldValue.Replace("-", "")
                    If _fieldValue.Length > 9 Then _fieldValue = _fieldValue.Substring(0, 9)
                    If _fieldValue.Length = 9 Then
                        ' Example: "12-3456789" loses its hyphen and is rebuilt as "12-3456789".
                        ' Any length other than nine after trimming returns the input.
                        _formattedFieldValue = String.Format("{0}-{1}", _fieldValue.Substring(0, 2), _fieldValue.Substring(2))
                        formattedFieldValue = _formattedFieldValue
                    End If

            End Select

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try

        Return formattedFieldValue


    End Function

    ''' <summary>
    ''' Checks one value against the chosen rule and shows a message for each failed check, so one
    ''' call can show several boxes. The result is also left in _isValidField.
    ''' </summary>
    Public Function ValidateFieldValue(ByVal fieldKey As String, ByVal fieldValue As String, validate As PDFValidateField, Optional distinctKey As String = "", Optional matchValue As String = "") As Boolean


        ' Reset first so a failure from an earlier call cannot carry over.
        _isValidField = True

        Trace.WriteLine(String.Format("entering ValidateFieldValue(""{0}"", ""{1}"")...", fieldKey, fieldValue))

        Try

            ' Nothing compared with an Integer is 0, so an empty value skips every check and
            ' counts as valid. A Nothing value throws here, shows the message, and still returns
            ' True.
            If Not fieldValue.Length = Nothing Then

                Select Case validate

                    Case PDFValidateField.SSN


                        ' IsNumeric accepts more than plain digits, so the Like test below
                        ' enforces the exact layout.
                        If IsNumeric(fieldValue.Replace("-", "")) Then

                            If Not (fieldValue Like "###-##-####") Then
                                _isValidField = False
                                MsgBox("Invalid Format: ###-##-####", MsgBoxStyle.Exclamation, _errorMessageTitle)
                            End If

                            ' The duplicate check runs even after a format failure. GetFieldValue
                            ' may show its own message box if distinctKey is not a text box.
                            If Not String.IsNullOrEmpty(distinctKey) Then
                                Dim secondaryValue = GetFieldValue(distinctKey)

                                ' Both sides are trimmed and lower-cased. If the other field is
                                ' Nothing, the comparison is False and the value passes.
                                If fieldValue.ToLower.Trim.Equals(secondaryValue?.ToLower.Trim) Then
                                    _isValidField = False
                                    MsgBox("TaxPayer and Spouse SSN cannot be same: " & fieldValue, MsgBoxStyle.Exclamation, _errorMessageTitle)
                                End If
                            End If
                        Else
                            _isValidField = False
                            MsgBox("SSN Field must contain only Numeric Values", MsgBoxStyle.Exclamation,
                                    _errorMessageTitle)
                        End If

                    Case PDFValidateField.EID, PDFValidateField.EIN

                        If IsNumeric(fieldValue.Replace("-", "")) Then

                            ' Example: "12-3456789" passes, while "123456789" fails because the
                            ' hyphen is missing.
                            If Not (fieldValue Like "##-#######") Then
                                _isValidField = False
                                MsgBox("Invalid Format: ##-#######", MsgBoxStyle.Exclamation, _errorMessageTitle)
                            End If
                        Else
                            _isValidField = False
                            MsgBox("EID/EIN Field must contain Numeric Values", MsgBoxStyle.Exclamation,
                                    _errorMessageTitle)
                        End If


                    Case PDFValidateField.MATCH

                        ' Case-insensitive. With the default empty matchValue, every non-empty
                        ' value fails.
                        If Not String.Equals(fieldValue.ToLower(), matchValue.ToLower()) Then
                            _isValidField = False
                            MsgBox("This Field value must be " & matchValue, MsgBoxStyle.Exclamation, _errorMessageTitle)
                        End If

                    Case PDFValidateField.DISTINCT

                        Dim secondaryValue = GetFieldValue(distinctKey)

                        ' Unlike the SSN branch, neither side is trimmed, so "123 " and "123"
                        ' count as different.
                        If String.Equals(fieldValue.ToLower(), secondaryValue?.ToLower()) Then
                            _isValidField = False
                            MsgBox("TaxPayer and Spouse SSN cannot be same: " & fieldValue, MsgBoxStyle.Exclamation, _errorMessageTitle)
                        End If

                End Select

            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try

        Return _isValidField


    End Function


    ''' <summary>
    ''' Fields are paired by position in sorted key order, not by name, so both pages must list
    ''' their fields in matching key order. All fields but push buttons are paired, only source fields
    ''' with a value are copied, and the target page needs at least as many fields as the source, or
    ''' the index lookup throws. No Try here, so errors reach the caller.
    ''' </summary>
    Public Sub CopyData(ByVal copyFromPageIndex As Int32, ByVal copyToPageIndex As Int32)
        ' A copied text value is written through SetFieldValue, so a target key that ends in a
        ' digit also fills the rest of its numbered group on the whole form.
        Trace.WriteLine("entering CopyData...")


        Dim fromPageFields As New List(Of PDFField)
        With pdfView4NetDisplay.Document
            For Each mField In .Pages(copyFromPageIndex).Fields
                fromPageFields.Add(mField)
            Next
        End With

        ' Only fields with a non-empty value land here. ToDictionary throws if a key repeats on
        ' the page.
        Dim fromPageInputFieldsWithValues As Dictionary(Of String, String) = fromPageFields.Where(Function(x) x.Type <> O2S.Components.PDFView4NET.Forms.PDFFieldType.PushButton AndAlso Not String.IsNullOrEmpty(CStr(x.Value))).ToDictionary(Function(x) x.Key, Function(x) CStr(x.Value))
        ' All non-button keys are kept, even empty ones, so that the positions stay aligned with
        ' the target list.
        Dim fromPageInputFieldsKeys As List(Of String) = fromPageFields.Where(Function(x) x.Type <> O2S.Components.PDFView4NET.Forms.PDFFieldType.PushButton).Select(Function(x) x.Key).ToList()
        fromPageInputFieldsKeys.Sort()


        Dim toPageFields As New List(Of PDFField)
        With pdfView4NetDisplay.Document
            For Each mField In .Pages(copyToPageIndex).Fields
                toPageFields.Add(mField)
            Next
        End With

        ' Values are gathered but only the keys of this dictionary are used below.
        Dim toPageInputFieldsWithValues As Dictionary(Of String, String) = toPageFields.Where(Function(x) x.Type <> O2S.Components.PDFView4NET.Forms.PDFFieldType.PushButton).ToDictionary(Function(x) x.Key, Function(x) CStr(x.Value))
        Dim toPageInputFieldsKeys As List(Of String) = toPageInputFieldsWithValues.Keys.ToList()
        toPageInputFieldsKeys.Sort()

        ' Example: sorted source keys A1, A2 paired with sorted target keys B1, B2 copy A1 to B1
        ' and A2 to B2, whatever their names.
        For index As Int32 = 0 To fromPageInputFieldsKeys.Count - 1

            Dim fromFieldValue As String = String.Empty
            Dim fromPageKey = fromPageInputFieldsKeys(index)
            Dim toPageKey = toPageInputFieldsKeys(index)

            ' Target field types other than text box or check box are skipped without any message.
            If pdfView4NetDisplay.Document.Form.Fields(toPageKey).Type = O2S.Components.PDFView4NET.Forms.PDFFieldType.TextBox Then 'TextBox

                If fromPageInputFieldsWithValues.TryGetValue(fromPageKey, fromFieldValue) Then
                    ' Source keys with no value are not in the dictionary, so the target keeps its
                    ' old text.
                    SetFieldValue(toPageKey, fromFieldValue)
                    pdfView4NetDisplay.Document.Form.Fields(toPageKey).Value = fromFieldValue
                End If


            ElseIf pdfView4NetDisplay.Document.Form.Fields(toPageKey).Type = O2S.Components.PDFView4NET.Forms.PDFFieldType.CheckBox Then

                'CheckBox
                Dim checkBoxValue As O2S.Components.PDF4NET.Forms.PDFCheckBoxField = CType(m_libraryDocument.Form.Fields(fromPageKey), O2S.Components.PDF4NET.Forms.PDFCheckBoxField)
                ' The checked state is read from m_libraryDocument by the source key, not from the
                ' viewer's document. If that field is not a check box, the cast on the line above
                ' throws out of CopyData.
                SetCheckBoxValue(toPageKey, checkBoxValue.Checked)
                pdfView4NetDisplay.Document.Form.Fields(toPageKey).Value = checkBoxValue.Checked
            End If

        Next

    End Sub

    ''' <summary>
    ''' Applies a value or an access mode to a field by key. There is no Try, so a bad key, a wrong
    ''' field class or an unparsable Boolean reaches the caller.
    ''' </summary>
    Public Sub ManageFilingStatusFields(ByVal fieldKey As String, ByVal fieldValue As String, ByVal fieldType As PDFFieldType, Optional fillType As PDFFillFields = PDFFillFields.Fill)

        Select Case fieldType
            Case PDFFieldType.CheckBox
                ' Convert.ToBoolean accepts only "True" or "False", case-insensitive and trimmed;
                ' any other text throws FormatException.
                CType(pdfView4NetDisplay.Document.Form.Fields(fieldKey), PDFCheckBoxField).Checked = Convert.ToBoolean(fieldValue)
            Case PDFFieldType.TextBox
                With pdfView4NetDisplay.Document.Form.Fields(fieldKey)
                    Select Case fillType
                        Case PDFFillFields.Fill
                            ' Only the first widget is shown or hidden. Fill makes it visible and
                            ' editable, and Block hides it and makes the field read-only.
                            .Widgets.Item(0).VisibilityStatus = PDFFieldWidgetVisibilityStatus.Visible
                            pdfView4NetDisplay.Document.Form.Fields(fieldKey).ReadOnly = False
                        Case PDFFillFields.Block
                            .Widgets.Item(0).VisibilityStatus = PDFFieldWidgetVisibilityStatus.NoView
                            pdfView4NetDisplay.Document.Form.Fields(fieldKey).ReadOnly = True
                    End Select
                End With
        End Select

    End Sub

End Class
