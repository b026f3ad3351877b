' Fills and checks PDF form fields in the viewer control, using XML map files that name the PDF
' fields for each form and year. For the W4 form, the Year elements under W4_TaxPayer and
' W4_Spouse list field names, and the copy routines walk them to move values from one year's
' fields to another's, or from taxpayer fields to the matching spouse fields. W4_YearsSelected
' must run before W4_MaritalStatus and CopyTaxPayer_Spouse, because it sets W4_yearSelected and
' fills W4_YearList, which those methods read to choose the years they touch. ValidateField and
' FormatPDFValue pick SSN, EIN and exempt rules from the field key, and HighlightPDFFormFields
' hands each form's XML entries to AddReadOnlyList. Each public routine catches exceptions and
' shows them in a message box instead of rethrowing.
Imports System.Text.RegularExpressions
Imports O2S.Components.PDFView4NET
Imports O2S.Components.PDFView4NET.Forms

Partial Public Class VelreLorInterop
    Inherits System.Windows.Forms.UserControl

#Region " Private Members "

#End Region

#Region " Public Methods "

#Region " PDF Specific routines "

#Region "-- W4 PDF "


    ''' <summary>
    ''' Runs the same year-to-year copy twice, first over taxpayer Year elements and then over
    ''' spouse ones. Both passes share one Try, so a failure in the taxpayer pass (a missing file or
    ''' an unknown field) also stops the spouse pass.
    ''' </summary>
    Public Sub Copy_NextYear(ByVal path As String)
        ' This routine copies next year data into current year data for W4 PDF Form
        Trace.WriteLine("entering Copy_NextYear...")
        Dim xmlDoc As XDocument = Nothing
        Try
            ' Step 1 - Load the XML Document Containing the data.
            xmlDoc = XDocument.Load(path & W4_XMLPath)

            ' Step 2 - Get the Required XML Element Node using Descendants method
            Dim currentTaxpayerData As IEnumerable(Of XElement) = From Node As XElement In xmlDoc.Descendants("W4_TaxPayer").Descendants("Year") Select Node

            ' The prefix must match the element names, such as TaxPayer_Single or Spouse_Single,
            ' so that SetW4DuplicateData can leave those entries out of the copy.
            SetW4DuplicateData(currentTaxpayerData, "TaxPayer")

            Dim currentSpouseData As IEnumerable(Of XElement) = From Node As XElement In xmlDoc.Descendants("W4_Spouse").Descendants("Year") Select Node
            SetW4DuplicateData(currentSpouseData, "Spouse")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
        End Try
    End Sub

    ''' <summary>
    ''' Treats every Year element whose YearSelected is not "CurrentYear" as a target and the first
    ''' Year element in the collection as the source. For each child of a target, the child of the
    ''' same name in the source holds the field name to read, and the target child's text holds the
    ''' field name to write. For example, if the first Year has &lt;X&gt;fieldA&lt;/X&gt; and a
    ''' FutureYear has &lt;X&gt;fieldB&lt;/X&gt;, fieldA's value goes into fieldB. Values are read
    ''' from m_libraryDocument, not from the viewer.
    ''' </summary>
    Private Sub SetW4DuplicateData(ByVal node As IEnumerable(Of XElement), ByVal prefixStr As String)
        ' Method generates a dictionary object containing a list for current and next year
        ' and then sets the selected year data in the PDF

        Trace.WriteLine("entering SetW4DuplicateData...")

        ' Step 3 - Loop through the collection using For each loop
        Dim yearSelected As String
        For Each year As XElement In node
            ' The element's text is taken through conversion to String. First throws if a Year has
            ' no YearSelected element, which ends the whole copy in the caller's Catch.
            yearSelected = (From item As XElement In year.Descendants("YearSelected") Select item).First
            If Not yearSelected = "CurrentYear" Then
                ' node is a lazy query, so First runs it again on each pass. The result is always
                ' the same element because nothing here changes the XML.
                Dim firstYear As XElement = (From item As XElement In node Select item).First
                For Each child As XElement In year.Descendants
                    ' The filing status, allowance and additional amount entries and YearSelected
                    ' itself are skipped, so those are never carried between years. Every other
                    ' descendant is treated as a field-name mapping.
                    If Not child.Name.ToString() = prefixStr + "_Single" AndAlso _
                    Not child.Name.ToString() = prefixStr + "_Married" AndAlso _
                    Not child.Name.ToString() = prefixStr + "_MarriedSingleRate" AndAlso _
                    Not child.Name.ToString() = prefixStr + "_TotalAllowances" AndAlso _
                    Not child.Name.ToString() = prefixStr + "_AdditionalAmount" AndAlso _
                    Not child.Name.ToString() = "YearSelected" Then
                        ' Element searches only the direct children of the first Year, while the
                        ' loop walks all descendants of the target. Name.ToString gives the plain
                        ' local name when no namespace is used.
                        Dim sourceKey As String = firstYear.Element(child.Name.ToString())
                        Dim targetKey As String = child.Value.ToString()

                        Dim viewDocument As PDFDocument = pdfView4NetDisplay.Document
                        ' The field type decides whether the Checked state or the text Value is
                        ' copied. Each branch writes twice: once through SetCheckBoxValue or
                        ' SetFieldText, and once straight into the viewer document's field.
                        If m_libraryDocument.Form.Fields.Item(sourceKey).Type = O2S.Components.PDF4NET.Forms.PDFFieldType.CheckBox Then
                            Dim chk As O2S.Components.PDF4NET.Forms.PDFCheckBoxField = m_libraryDocument.Form.Fields(sourceKey)
                            SetCheckBoxValue(targetKey, chk.Checked)
                            '---set PDFView4net form value---
                            viewDocument.Form.Fields(targetKey).Value = chk.Checked
                        Else
                            Dim fieldValueText As String = m_libraryDocument.Form.Fields.Item(sourceKey).Value.ToString()
                            SetFieldText(targetKey, fieldValueText)
                            '---set PDFView4net form value---
                            viewDocument.Form.Fields(targetKey).Value = fieldValueText
                        End If
                    End If
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' Copies values entered in taxpayer fields into the matching spouse fields of the viewer
    ''' document, only for the years the user can see. A missing XML file is only traced: Exit Try
    ''' jumps to the closing trace without a message box.
    ''' </summary>
    Public Sub CopyTaxPayer_Spouse(ByVal path As String, ByVal pageNo As Integer) ' Copy Tax Payer to Spouse
        Trace.WriteLine("entering CopytaxPayer_Spouse...")
        Try
            If Not IO.File.Exists(path & W4_XMLPath) Then
                Trace.WriteLine(W4_XMLPath & " not found, or does not exist.")
                Exit Try
            End If

            Dim xmlDoc As XDocument = XDocument.Load(path & W4_XMLPath)
            ' Step 1 - Load the XML Document Containing the data.
            Dim nodes As IEnumerable(Of XElement) = From Node As XElement In xmlDoc.Descendants("W4_TaxPayer").Descendants("Year") Select Node
            ' Count enumerates the lazy query once, and the For Each enumerates it a second time.
            Trace.WriteLine("nodes = " + nodes.Count.ToString())
            For Each Node As XElement In nodes
                Dim YearSelected As String = (From cselectedYear As XElement In Node.Descendants("YearSelected") Select cselectedYear).First

                '---Copy only Visible Fields---
                If W4_yearSelected = 2 Then
                    ' With both years selected, pageNo picks the year: page 1 processes elements
                    ' not marked FutureYear, and page 2 processes elements not marked CurrentYear.
                    ' For example, pageNo = 2 with "CurrentYear" gives Not (False Or False) =
                    ' True, so that element is skipped.
                    If Not ((pageNo = 1 And YearSelected <> "FutureYear") Or (pageNo = 2 And YearSelected <> "CurrentYear")) Then
                        Continue For
                    End If
                Else
                    ' With one year selected, pageNo is ignored: W4_yearSelected 0 keeps only
                    ' non-FutureYear elements, and 1 keeps only non-CurrentYear ones. Any other
                    ' value skips every element, so nothing is copied.
                    If Not ((W4_yearSelected = 0 And YearSelected <> "FutureYear") Or (W4_yearSelected = 1 And YearSelected <> "CurrentYear")) Then
                        Continue For
                    End If
                End If

                Trace.WriteLine("ExecuteCopy...")
                For Each child As XElement In Node.Descendants
                    If Not child.Name.ToString() = "TaxPayer_Single" AndAlso _
                    Not child.Name.ToString() = "TaxPayer_Married" AndAlso _
                    Not child.Name.ToString() = "TaxPayer_MarriedSingleRate" AndAlso _
                    Not child.Name.ToString() = "TaxPayer_TotalAllowances" AndAlso _
                    Not child.Name.ToString() = "TaxPayer_AdditionalAmount" AndAlso _
                    Not child.Name.ToString() = "YearSelected" Then

                        Dim taxpayerKey As String = child.Value.ToString()
                        ' The spouse field name comes from the taxpayer name by a case-sensitive
                        ' replace, so taxpayerSSN_CurrentYear becomes spouseSSN_CurrentYear. A
                        ' name without lowercase "taxpayer" maps to itself.
                        Dim spouseKey As String = child.Value.ToString().Replace("taxpayer", "spouse")

                        Dim viewDocument As PDFDocument = pdfView4NetDisplay.Document
                        ' Unlike SetW4DuplicateData, both source and target fields live in the
                        ' viewer document. Checkboxes copy Checked, and other fields go through
                        ' GetFormFieldText and SetFormFieldText.
                        If pdfView4NetDisplay.Document.Form.Fields.Item(taxpayerKey).Type = O2S.Components.PDFView4NET.Forms.PDFFieldType.CheckBox Then
                            Dim chk As PDFCheckBoxField = pdfView4NetDisplay.Document.Form.Fields(taxpayerKey)

                            '---Set form field value here---
                            viewDocument.Form.Fields(spouseKey).Value = chk.Checked
                        Else
                            Dim taxpayerText = GetFormFieldText(taxpayerKey)
                            SetFormFieldText(spouseKey, taxpayerText)
                        End If

                    End If
                Next
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
        End Try
        Trace.WriteLine("leaving CopytaxPayer_Spouse...")
    End Sub

    ''' <summary>
    ''' Records the year choice and puts the matching year suffixes at the front of W4_YearList: 0
    ''' gives CurrentYear, 1 gives FutureYear, and 2 gives CurrentYear then FutureYear. Insert does
    ''' not clear the list, so older entries shift down and only the first one or two slots reflect
    ''' the latest call. Any other value stores the number but adds nothing.
    ''' </summary>
    Private Sub W4_YearsSelected(ByVal yearsSelected As Integer)
        Trace.WriteLine("entering W4_YearsSelected...")
        W4_yearSelected = yearsSelected
        Try
            Select Case yearsSelected
                Case 0
                    W4_YearList.Insert(0, "CurrentYear")
                Case 1
                    W4_YearList.Insert(0, "FutureYear")
                Case 2
                    W4_YearList.Insert(0, "CurrentYear")
                    W4_YearList.Insert(1, "FutureYear")
                Case Else
            End Select
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Depends on state set by W4_YearsSelected. With one year, filing_Status_1 applies to
    ''' W4_YearList(0). With both years, filing_Status_1 applies to item 0 (CurrentYear) and
    ''' filing_Status_2 to item 1 (FutureYear); otherwise filing_Status_2 is unused. If the list is
    ''' too short, Item throws and the message box reports it.
    ''' </summary>
    Public Sub W4_MaritalStatus(ByVal filing_Status_1 As Integer, ByVal filing_Status_2 As Integer)
        Trace.WriteLine("entering W4_MaritalStatus...")
        Try
            Select Case W4_yearSelected
                Case 0, 1
                    SetW4_MaritalStatus(filing_Status_1, W4_YearList.Item(0))
                Case 2
                    SetW4_MaritalStatus(filing_Status_1, W4_YearList.Item(0))
                    SetW4_MaritalStatus(filing_Status_2, W4_YearList.Item(1))
                Case Else
            End Select
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Builds checkbox names by appending the year suffix, such as taxpayerSingle_CurrentYear, and
    ''' sets the taxpayer and spouse boxes the same way. Codes 1, 3 and 4 check Single and clear
    ''' Married, 0, 2 and 7 do the reverse, and 5 and 6 clear both. Any other code leaves the boxes
    ''' unchanged. DirectCast throws if a named field is not a checkbox, ending at the message box
    ''' with any earlier boxes already set.
    ''' </summary>
    Private Sub SetW4_MaritalStatus(ByVal filing_Status As Integer, ByVal W4_Year As String)
        Trace.WriteLine("entering SetW4_MaritalStatus...")
        Try
            '------Checked status------

            '-----1:Single OR 3: Married But withhold at higher Single rate OR 4:Single Filing---
            Select Case filing_Status
                Case 1, 3, 4
                    With pdfView4NetDisplay.Document.Form
                        DirectCast(.Fields.Item("taxpayerSingle_" & W4_Year), PDFCheckBoxField).Checked = True
                        DirectCast(.Fields.Item("spouseSingle_" & W4_Year), PDFCheckBoxField).Checked = True
                        DirectCast(.Fields.Item("taxpayerMarried_" & W4_Year), PDFCheckBoxField).Checked = False
                        DirectCast(.Fields.Item("spouseMarried_" & W4_Year), PDFCheckBoxField).Checked = False
                    End With
                Case 0, 2, 7
                    '-----0: Married OR 2: Married Filing JointIy OR 7: Married filing separately with Multiple Jobs---
                    With pdfView4NetDisplay.Document.Form
                        DirectCast(.Fields.Item("taxpayerMarried_" & W4_Year), PDFCheckBoxField).Checked = True
                        DirectCast(.Fields.Item("spouseMarried_" & W4_Year), PDFCheckBoxField).Checked = True
                        DirectCast(.Fields.Item("taxpayerSingle_" & W4_Year), PDFCheckBoxField).Checked = False
                        DirectCast(.Fields.Item("spouseSingle_" & W4_Year), PDFCheckBoxField).Checked = False
                    End With
                Case 5, 6
                    '-----5:Head Of Household OR 6: Qualifying widow---
                    With pdfView4NetDisplay.Document.Form
                        DirectCast(.Fields.Item("taxpayerMarried_" & W4_Year), PDFCheckBoxField).Checked = False
                        DirectCast(.Fields.Item("spouseMarried_" & W4_Year), PDFCheckBoxField).Checked = False
                        DirectCast(.Fields.Item("taxpayerSingle_" & W4_Year), PDFCheckBoxField).Checked = False
                        DirectCast(.Fields.Item("spouseSingle_" & W4_Year), PDFCheckBoxField).Checked = False
                    End With
                Case Else
            End Select
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
            Exit Sub
        End Try
    End Sub

#End Region

#End Region
    ''' <summary>
    ''' Returns the name of the field's type, such as CheckBox, from the viewer document. An empty
    ''' or Nothing key, or a lookup that throws, gives an empty string.
    ''' </summary>
    Public Function GetFormFieldType(ByVal fieldKey As String) As String
        Dim fieldType = String.Empty
        Try
            If Not (String.IsNullOrEmpty(fieldKey)) Then
                fieldType = pdfView4NetDisplay.Document.Form.Fields(fieldKey).Type.ToString()
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
        End Try
        Return fieldType

    End Function

    ''' <summary>
    ''' Works in two modes. When _pdfFormType is anything but NONE, rules come from fieldValidations
    ''' by key. With NONE, built-in SSN, EIN and Exempt rules are chosen by key. Only failures of
    ''' the built-in rules set invalidFieldError for the caller.
    ''' </summary>
    Private Function ValidateField(ByVal fieldKey As String, ByVal fieldValue As String) As Boolean
        ' This method validates fields which have validation Pattern defined in field validations local xml file assuming all fields. 
        ' Returns true if pattern doesnot exist. If pattern matches returns true else false.

        Dim validStatus As Boolean = True

        Trace.WriteLine("entering ValidateField...")

        ' This lookup sits outside the Try, so anything it throws reaches the caller instead of
        ' becoming False. Checkbox fields always pass.
        If pdfView4NetDisplay.Document.Form.Fields(fieldKey).Type = O2S.Components.PDFView4NET.Forms.PDFFieldType.CheckBox Then
            Trace.WriteLine("INFO:  skipping form field validation for checkbox.")
            Return validStatus
        End If

        Try
            If Not _pdfFormType = PdfFormType.NONE Then
                'use local pattern file to validate the fields
                If fieldValidations Is Nothing Then Return True

                Trace.WriteLine(String.Format("found PDFFormType - {0}", _pdfFormType.ToString()))

                'check for field in pattern file
                If fieldValidations.ContainsKey(fieldKey) Then
                    Trace.WriteLine("validating field " & fieldKey)
                    ' A key with no entry in fieldValidations passes.
                    Dim likePattern As String = fieldValidations.Item(fieldKey).LikePattern
                    Dim regExPattern = fieldValidations.Item(fieldKey).RegExPattern


                    '--Check for pattern & validate fields--
                    If Not String.IsNullOrEmpty(likePattern) Then
                        Trace.WriteLine("using LIKE pattern...")
                        ' Like must match the whole value.
                        validStatus = fieldValue Like likePattern
                    End If

                    ' When both patterns are present, the regex result overwrites the Like result,
                    ' so the Like pattern then has no effect.
                    If Not String.IsNullOrEmpty(regExPattern) Then
                        Trace.WriteLine("using REGEX pattern...")
                        ' Match succeeds on a match anywhere in the value unless the pattern
                        ' itself is anchored.
                        Dim patternRegex As New Regex(regExPattern)
                        Dim patternMatch As Match = patternRegex.Match(fieldValue)
                        validStatus = patternMatch.Success
                    End If

                End If


            Else
                ' Validation logic for the PDF forms.
                ' Skip validation if the field value is not entered
                If fieldValue.Length Then

                    '1040 ES  Client/Spouse SSN/ENI Field Validation
                    If fieldKey.Contains("1040ESClientSSN") Or fieldKey.Contains("1040ESSpouseSSN") Or
                        (fieldKey = "taxpayerSSN_CurrentYear") Or (fieldKey = "spouseSSN_CurrentYear") Or
                        (fieldKey = "taxpayerSSN_FutureYear") Or (fieldKey = "spouseSSN_FutureYear") Then

                        ' Empty values skip all built-in checks, because a Length of 0 converts to
                        ' False. The numeric test runs first: "12a-45-6789" gets the numeric
                        ' message, "123456789" is numeric but gets the format message, and
                        ' "123-45-6789" passes both.
                        validStatus = IsNumeric(fieldValue.Replace("-", ""))
                        If Not validStatus Then
                            invalidFieldError = "SSN Field should be numeric"
                            Return validStatus
                        End If

                        ' SSN Valid format ###-##-#### 
                        validStatus = fieldValue Like "###-##-####"
                        If Not validStatus Then
                            invalidFieldError = "Invalid Format: ###-##-####"
                            Return validStatus
                        End If

                        ' You can not specify the same SSN for the taxpayer and spouse
                        Dim strYear As String = fieldKey.Substring(fieldKey.Length - 1)
                        ' strYear is the key's last character, so 1040ESClientSSN_1 is compared
                        ' with 1040ESSpouseSSN_1. The W4 taxpayerSSN and spouseSSN keys match
                        ' neither Contains test, so they get no duplicate check. Or evaluates both
                        ' sides, but the AndAlso inside each side reads the other field only when
                        ' the key matches.
                        If (fieldKey.Contains("1040ESClientSSN") AndAlso pdfView4NetDisplay.Document.Form.Fields("1040ESSpouseSSN_" & strYear).Value = fieldValue) Or
                            (fieldKey.Contains("1040ESSpouseSSN") AndAlso pdfView4NetDisplay.Document.Form.Fields("1040ESClientSSN_" & strYear).Value = fieldValue) Then
                            validStatus = False
                            invalidFieldError = "Taxpayer and Spouse SSN cannot be the same."
                            Return validStatus
                        End If

                    ' 1041 ES EID/EIN Validation
                    ElseIf fieldKey.Contains("1041ES_EID") Or (fieldKey = "spouseEIN_CurrentYear") Or (fieldKey = "spouseEIN_FutureYear") Or (fieldKey = "taxpayerEIN_CurrentYear") Or (fieldKey = "taxpayerEIN_FutureYear") Then

                        ' Mirrors the SSN checks with the format ##-#######, so "12-3456789"
                        ' passes. There is no duplicate check for EINs.
                        validStatus = IsNumeric(fieldValue.Replace("-", ""))
                        If Not validStatus Then
                            invalidFieldError = "EID/EIN Field should be numeric"
                            Return validStatus
                        End If

                        ' EIN Valid format ##-####### 
                        validStatus = fieldValue Like "##-#######"
                        If Not validStatus Then
                            invalidFieldError = "Invalid Format: ##-#######"
                            Return validStatus
                        End If

                    'validate exempt values
                    ElseIf fieldKey.Contains("Exempt") Then
                        ' The value is lowercased before comparing, so "EXEMPT" and "Exempt" pass.
                        ' Because of the ElseIf chain, an SSN or EIN key that contains "Exempt"
                        ' never reaches this check.
                        validStatus = String.Equals(fieldValue.ToLower(), "exempt")
                        If Not validStatus Then
                            invalidFieldError = "This Field value must be Exempt"
                            Return validStatus
                        End If
                    End If

                End If ' field value check
            End If 'PDF form type

        Catch ex As Exception
            ' Any exception inside the Try fails the field without setting invalidFieldError.
            validStatus = False
        End Try

        Trace.WriteLine("leaving ValidateField with result = " & validStatus.ToString() & "...")

        Return validStatus
    End Function

    ''' <summary>
    ''' Inserts dashes into SSN and EIN values, using the same key tests as ValidateField. Dashes
    ''' are stripped and the rest is cut to nine characters, and the value is reformatted only when
    ''' exactly nine remain: SSN "123456789" becomes "123-45-6789", and EIN "123456789" becomes
    ''' "12-3456789". Shorter input is returned as typed, dashes included, because tmpString still
    ''' holds the original value. Characters are not checked for digits.
    ''' </summary>
    Private Function FormatPDFValue(ByVal fieldKey As String, ByVal fieldValue As String) As String
        Dim tmpString As String = fieldValue
        Trace.WriteLine("entering FormatPDFValue...")
        Try
            ' SSN format ###-##-#### 
            If fieldKey.Contains("1040ESClientSSN") Or fieldKey.Contains("1040ESSpouseSSN") Or
            (fieldKey = "taxpayerSSN_CurrentYear") Or (fieldKey = "spouseSSN_CurrentYear") Or
            (fieldKey = "taxpayerSSN_FutureYear") Or (fieldKey = "spouseSSN_FutureYear") Then

                If fieldValue.Contains("-") Then
                    fieldValue = fieldValue.Replace("-", "")
                End If

                If fieldValue.Length > 9 Then
                    fieldValue = fieldValue.Substring(0, 9)
                End If

                ' SSN format ###-##-#### 
                If fieldValue.Length = 9 Then
                    tmpString = String.Format("{0}-{1}-{2}", fieldValue.Substring(0, 3), fieldValue.Substring(3, 2), fieldValue.Substring(5))
                End If

                ' Exit Try keeps SSN keys from reaching the EIN block.
                Exit Try
            End If

            ' EIN Format 1041 ES, 1040, ##-#######
            If fieldKey.Contains("1041ES_EID") Or (fieldKey = "spouseEIN_CurrentYear") Or (fieldKey = "spouseEIN_FutureYear") Or (fieldKey = "taxpayerEIN_CurrentYear") Or (fieldKey = "taxpayerEIN_FutureYear") Then
                If fieldValue.Contains("-") Then
                    fieldValue = fieldValue.Replace("-", "")
                End If

                If fieldValue.Length > 9 Then
                    fieldValue = fieldValue.Substring(0, 9)
                End If

                ' EIN format ##-####### 
                If fieldValue.Length = 9 Then
                    tmpString = String.Format("{0}-{1}", fieldValue.Substring(0, 2), fieldValue.Substring(2))
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
        End Try

        Return tmpString
    End Function

    ''' <summary>
    ''' Loads the XML map for the form and passes its Voucher or Year elements, with a year selector
    ''' and fillType, to AddReadOnlyList. The ES forms pass -1 as the selector, while W4 passes
    ''' W4_yearSelected, first for the taxpayer and then for the spouse. ES1040 and ES1041 both load
    ''' ES1040_XMLPath and differ only in the parent element they read. Any other form name does
    ''' nothing.
    ''' </summary>
    Private Sub HighlightPDFFormFields(ByVal _path As String, ByVal formName As ITPForms, ByVal fillType As PDFFillFields)

        Dim XMLDoc As XDocument = Nothing
        Dim readOnlyFields As IEnumerable(Of XElement) = Nothing

        Trace.WriteLine("entering HighlightPDFFormFields...")
        Try
            Select Case formName

                Case ITPForms.ES1040
                    XMLDoc = XDocument.Load(_path & ES1040_XMLPath)
                    ' Step 2 - Get the Required XML Element Node using Descendants method
                    readOnlyFields = From Node As XElement In XMLDoc.Descendants("PaymentVocher_1040ES").Descendants("Voucher") Select Node
                    AddReadOnlyList(readOnlyFields, -1, fillType)

                Case ITPForms.ES1041
                    XMLDoc = XDocument.Load(_path & ES1040_XMLPath)
                    ' Step 2 - Get the Required XML Element Node using Descendants method
                    readOnlyFields = From Node As XElement In XMLDoc.Descendants("PaymentVocher_1041ES").Descendants("Voucher") Select Node
                    AddReadOnlyList(readOnlyFields, -1, fillType)

                Case ITPForms.W4
                    XMLDoc = XDocument.Load(_path & W4_XMLPath)
                    Dim currentTaxpayer_ReadOnlyFields As IEnumerable(Of XElement) = From Node As XElement In XMLDoc.Descendants("W4_TaxPayer").Descendants("Year") Select Node
                    AddReadOnlyList(currentTaxpayer_ReadOnlyFields, W4_yearSelected, fillType)
                    readOnlyFields = Nothing
                    Dim currentSpouse_ReadOnlyFields As IEnumerable(Of XElement) = From Node As XElement In XMLDoc.Descendants("W4_Spouse").Descendants("Year") Select Node
                    AddReadOnlyList(currentSpouse_ReadOnlyFields, W4_yearSelected, fillType)
                Case Else
            End Select
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
            Exit Sub
        End Try
    End Sub
#End Region
End Class
