' Loads PDF files into the embedded viewer control and keeps a second PDF library document of the
' same content in m_libraryDocument. The loaders typically clear both documents first, set the
' library serial numbers, then load from a path, a temp file, or an in-memory merge of several
' files. Form loaders may then read ValidationsAndRestrictions.xml into fieldValidations and push
' each text box's maximum length onto the displayed form. Other helpers build ReadOnlyFieldsList
' and change field highlight and visibility. Failures are caught inside each method and shown as a
' message box titled with _errorMessageTitle rather than rethrown, so callers never see an
' exception.
Imports O2S.Components.PDFView4NET
Imports O2S.Components.PDFView4NET.Forms
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Xml


Partial Public Class VelreLorInterop
    Inherits System.Windows.Forms.UserControl


    'PDF4NET serial number for o2 software

    'PDF4VIEWNET serial number for o2 software


    Private Sub AddReadOnlyList(mainNode As IEnumerable(Of XElement), w4_year As Integer, fillType As PDFFillFields)
        ' count is declared but never read; the method's only outputs are the highlight calls and
        ' additions to ReadOnlyFieldsList.
        Dim count As Integer = 0
        Trace.WriteLine("entering AddReadOnlyList...")

        Try
            For Each node In mainNode

                ' Each node's descendant elements hold field keys as their text; the scan stops at
                ' a year marker so only the fields for the chosen year are handled.
                For Each element In node.Descendants
                    ' Exit For leaves only this inner loop, so later nodes are still scanned.
                    ' Example: with w4_year 0 and descendant values "A", "B", "FutureYear", "C",
                    ' only A and B are handled for this node.
                    If w4_year = 0 AndAlso element.Value.ToString = "FutureYear" Then Exit For
                    If w4_year = 1 AndAlso element.Value.ToString = "CurrentYear" Then Exit For

                    ' The comparison is exact and case-sensitive, so any value other than "False"
                    ' puts the field on the read-only list. An element with no ReadOnly attribute
                    ' throws here, and the Catch skips every remaining node.
                    If element.Attribute("ReadOnly").Value = "False" Then
                        ' Editable fields are highlighted with style 0 for a single chosen year
                        ' and style 3 when w4_year is -1.
                        If w4_year <> -1 Then
                            SetFieldHighlightColor(element.Value.ToString, fillType, 0)
                        Else
                            SetFieldHighlightColor(element.Value.ToString, fillType, 3)
                        End If

                    Else
                        ReadOnlyFieldsList.Add(element.Value.ToString)
                    End If
                Next

                ' With w4_year -1 only the first node is processed.
                If w4_year = -1 Then Exit For

            Next

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
        End Try


    End Sub
    Private Sub SetFieldVisibilityStatus(ByVal _fieldKey As String, fillType As PDFFillFields)
        Try
            Dim _newKey As String
            Trace.WriteLine("entering SetFieldVisibilityStatus...")

            ' Each logical field exists as four numbered copies, so a key of "Name" touches Name_1
            ' through Name_4.
            For ind As Integer = 1 To 4

                _newKey = _fieldKey & "_" & ind.ToString()
                Dim Field As PDFField = pdfView4NetDisplay.Document.Form.Fields(_newKey)

                ' Only the first widget of each copy is changed, and any fillType other than Fill
                ' or Block leaves visibility as it is. An exception on any copy ends the loop, so
                ' later suffixes keep their old state.
                Select Case fillType
                    Case PDFFillFields.Fill
                        Field.Widgets(0).VisibilityStatus = PDFFieldWidgetVisibilityStatus.Display

                    Case PDFFillFields.Block
                        Field.Widgets(0).VisibilityStatus = PDFFieldWidgetVisibilityStatus.Hidden

                End Select

            Next

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
        End Try

    End Sub
    ''' <summary>
    ''' The parameter is untyped, so any object can be passed. The result is True only when that
    ''' exact value is in ReadOnlyFieldsList and defaults to False.
    ''' </summary>
    Private Function IsReadOnlyField(ByVal _fieldKey) As Boolean
        Try
            Trace.WriteLine("entering IsReadOnlyField...")
            IsReadOnlyField = False
            If Me.ReadOnlyFieldsList.Contains(_fieldKey) Then
                IsReadOnlyField = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
        End Try
    End Function
    Public Sub LoadTempDocument(tempFilePath As String)
        Dim filedata() As Byte
        Dim tmpdocument As PDFDocument
        Dim fi As FileInfo
        Dim fs As FileStream
        Dim br As BinaryReader
        Dim file_Length As Long

        ' A missing file does nothing, and the currently displayed document stays in place.
        If File.Exists(tempFilePath) Then
            Try
                'Clear any previous opened view doc
                Me.pdfView4NetDisplay.Document = Nothing
                ' Both documents are released before the new file is read, so a failure further
                ' down leaves the viewer empty rather than showing stale content.
                Me.m_libraryDocument = Nothing
                tmpdocument = New PDFDocument()
                tmpdocument.SerialNumber = Me.pdf4viewNet_serialNumber
                fi = New FileInfo(tempFilePath)
                file_Length = fi.Length
                fs = New FileStream(tempFilePath, FileMode.Open, FileAccess.Read)
                br = New BinaryReader(fs)
                ' The whole file is read into memory so the same bytes can back both the library
                ' document and the viewer document.
                filedata = br.ReadBytes(file_Length)
                fs.Close()
                ms_Temp = New MemoryStream(filedata, 0, filedata.Length)
                ms_Temp.Write(filedata, 0, filedata.Length)

                ' The library document and the viewer document are built from the same stream
                ' instance.
                Me.m_libraryDocument = New O2S.Components.PDF4NET.PDFDocument(ms_Temp)
                Me.m_libraryDocument.SerialNumber = Me.pdf4net_serialNumber


                tmpdocument.Load(ms_Temp)
                Me.pdfView4NetDisplay.Document = tmpdocument

            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' yearsSelected chooses the file: 0 loads the current-year form, 1 loads the future-year form,
    ''' and 2 shows both merged. Any other value still passes through W4_YearsSelected but leaves
    ''' the viewer empty.
    ''' </summary>
    Public Sub Load_W4Form(w4_FilePath As String, yearsSelected As Integer)
        Dim tmpDocument As New PDFDocument
        tmpDocument.SerialNumber = Me.pdf4viewNet_serialNumber
        Me.pdfView4NetDisplay.Document = Nothing
        Me.m_libraryDocument = Nothing

        Dim W4_currentForm As String = Nothing
        Dim W4_futureForm As String = Nothing
        Me._pgmdirPath = w4_FilePath
        Try
            ' W4_YearsSelected is called before any file is opened, so it runs even if loading
            ' later fails.
            Me.W4_YearsSelected(yearsSelected)
            If yearsSelected = 0 Then
                ' current year was selected
                W4_currentForm = w4_FilePath & Me.W4_PDF_Current
                Me.m_libraryDocument = New O2S.Components.PDF4NET.PDFDocument(W4_currentForm)
                Me.m_libraryDocument.SerialNumber = Me.pdf4net_serialNumber
                tmpDocument.Load(W4_currentForm)
                Me.pdfView4NetDisplay.Document = tmpDocument

            ElseIf yearsSelected = 1 Then
                ' future year was selected
                W4_futureForm = w4_FilePath & Me.W4_PDF_Future
                Me.m_libraryDocument = New O2S.Components.PDF4NET.PDFDocument(W4_futureForm)
                Me.m_libraryDocument.SerialNumber = Me.pdf4net_serialNumber
                tmpDocument.Load(W4_futureForm)
                Me.pdfView4NetDisplay.Document = tmpDocument
            ElseIf yearsSelected = 2 Then
                ' current and future were selected
                W4_currentForm = w4_FilePath & Me.W4_PDF_Current
                W4_futureForm = w4_FilePath & Me.W4_PDF_Future

                'merge files into a temp file
                O2S.Components.PDF4NET.PDFFile.PDFFile.SerialNumber = Me.pdf4net_serialNumber
                ' The merged file is cached in the program folder and only created when absent. If
                ' W4_Form.pdf already exists, it is reused even when the source forms have
                ' changed.
                Dim tmpFilePath As String = Me._pgmdirPath & "\W4_Form.pdf"
                If Not File.Exists(tmpFilePath) Then
                    Dim files As String() = New String() {W4_currentForm, W4_futureForm}
                    O2S.Components.PDF4NET.PDFFile.PDFFile.MergeFiles(tmpFilePath, files)
                End If
                'display file
                Me.pdfView4NetDisplay.Document = tmpDocument
                tmpDocument.Load(tmpFilePath)
                Me.m_libraryDocument = New O2S.Components.PDF4NET.PDFDocument(tmpFilePath)


            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
        End Try
    End Sub

    Public Sub Load1040ES(path As String, filingStatus As Integer)
        Try
            ' The path is concatenated directly with the file name, so it needs a trailing
            ' separator.
            Me.FilePath = path & Me.ES1040_PDF
            Me._pgmdirPath = path
            Me.pdfView4NetDisplay.Document = Nothing
            Dim tmp1040ESDoc As New PDFDocument()
            tmp1040ESDoc.SerialNumber = Me.pdf4viewNet_serialNumber
            Me.m_libraryDocument = Nothing
            Me.m_libraryDocument = New O2S.Components.PDF4NET.PDFDocument(Me.FilePath)
            Me.m_libraryDocument.SerialNumber = Me.pdf4net_serialNumber
            tmp1040ESDoc.Load(Me.FilePath)
            Me.pdfView4NetDisplay.Document = tmp1040ESDoc
            ' The filing status is applied only after the viewer holds the new document, so the
            ' method writing it works on the loaded form.
            Me.Set1040ES_FilingStatus(filingStatus)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
        End Try
    End Sub
    Public Sub Load1041ES(path As String)
        Try
            Me.FilePath = path & Me.ES1041_PDF
            Me._pgmdirPath = path
            Me.pdfView4NetDisplay.Document = Nothing
            Dim tmp1041ESDoc As New PDFDocument()
            tmp1041ESDoc.SerialNumber = Me.pdf4viewNet_serialNumber
            Me.m_libraryDocument = Nothing
            Me.m_libraryDocument = New O2S.Components.PDF4NET.PDFDocument(Me.FilePath)
            Me.m_libraryDocument.SerialNumber = Me.pdf4net_serialNumber
            tmp1041ESDoc.Load(Me.FilePath)
            Me.pdfView4NetDisplay.Document = tmp1041ESDoc

            'Set year on form, default year -12/15
            For ind As Integer = 1 To 4
                Dim s_yearName As String = "1041ESYear" & "_" & ind.ToString
                Me.SetFieldText(s_yearName, "12/15")
                tmp1041ESDoc.Form.Fields(s_yearName).Value = "12/15"
            Next

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
        End Try
    End Sub


    ''' <summary>
    ''' Plain storage for a formatted value; nothing in this code validates or formats what is
    ''' assigned.
    ''' </summary>
    Public Property FormattedFieldValue As String
        Get
            Return Me._formattedFieldValue
        End Get
        Set(value As String)
            Me._formattedFieldValue = value
        End Set
    End Property

    ''' <summary>
    '''	Applies the field length restrictions found in ValidationsAndRestrictions.xml
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Sub ApplyFieldLengthRestrictionsToForm()
        ' The target is whatever document DisplayDocument returns when this runs, so this method
        ' must run after the viewer has been loaded.
        Dim _doc As PDFDocument = Me.DisplayDocument
        Dim field As PDFField
        Dim textbox As PDFTextBoxField
        Dim maxLength As Short


        Trace.WriteLine("entering ApplyFieldLengthRestrictionsToForm...")
        Try

            ' Exit Try skips the rest of the Try block but still reaches the closing trace line
            ' below.
            If _doc Is Nothing Then
                Trace.WriteLine("[ERROR]:  view document is nothing.")
                Exit Try
            End If

            Trace.WriteLine("found " & _doc.Form.Fields.Count.ToString() & " fields")

            ' Only text boxes that have an entry in fieldValidations are changed; a MaxLength of
            ' -1 means the entry sets no limit.
            For Each field In _doc.Form.Fields
                If (field.Type = PDFFieldType.TextBox) Then
                    If fieldValidations IsNot Nothing Then
                        If fieldValidations.ContainsKey(field.Name) Then
                            maxLength = fieldValidations.Item(field.Name).MaxLength
                            If maxLength <> -1 Then
                                ' The field is looked up again by name and cast, because the loop
                                ' variable is typed as the general field class.
                                textbox = DirectCast(_doc.Form.Fields(field.Name), PDFTextBoxField)
                                textbox.MaxLength = maxLength
                            End If
                        End If
                    End If
                End If

                Trace.WriteLine("name = " & field.Name)
            Next

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
        End Try

        Trace.WriteLine("leaving ApplyFieldLengthRestrictionsToForm...")

    End Sub

    ''' <summary>
    '''	Loads the field validations from ValidationsAndRestrictions.xml
    ''' </summary>
    ''' <param name="applicationFolder">Current working application folder path.</param>
    ''' <remarks>
    ''' Loads the field validations from ValidationsAndRestrictions.xml
    ''' Applies field length restrictions after loading of field validations
    ''' </remarks>
    ''' <seealso cref="ApplyFieldLengthRestrictionsToForm"></seealso>
    Public Sub LoadValidations(applicationFolder As String)

        ' LoadFormFieldValidations takes the parent directory of this value, so pass a file path
        ' or a folder with a trailing separator. "C:\App\" looks in C:\App, while "C:\App" would
        ' look in C:\.
        Me._pgmdirPath = applicationFolder
        Me.LoadFormFieldValidations()

    End Sub

    ''' <summary>
    '''	Loads the field validations from ValidationsAndRestrictions.xml
    ''' </summary>
    ''' <remarks>
    ''' Loads the field validations from ValidationsAndRestrictions.xml
    ''' Applies field length restrictions after loading of field validations
    ''' </remarks>
    ''' <seealso cref="ApplyFieldLengthRestrictionsToForm"></seealso>
    Private Sub LoadFormFieldValidations()
        Dim nodes As XmlNodeList
        Dim main As XmlNode
        Dim name As String
        Dim validation As FieldValidation

        Trace.WriteLine("entering LoadFormFieldValidations...")

        Trace.WriteLine("PGMDIR = " & Me._pgmdirPath)

        ' With no path set, there is nowhere to look for the XML, so the existing validations are
        ' kept untouched.
        If String.IsNullOrEmpty(Me._pgmdirPath) Then
            Trace.WriteLine("[WARNING]:  program folder not found, or does not exist.")
            Exit Sub
        End If

        Try

            ' The dictionary is reused and emptied, so entries from an earlier form never carry
            ' over to this load.
            If fieldValidations Is Nothing Then
                fieldValidations = New Dictionary(Of String, FieldValidation)
            Else
                fieldValidations.Clear()
            End If

            validations = New System.Xml.XmlDocument
            ' A null resolver stops the XML load from fetching external DTDs or entities.
            validations.XmlResolver = Nothing

            ' When _pgmdirPath is a PDF path such as C:\Forms\a.pdf, the rules file is read from
            ' C:\Forms\ValidationsAndRestrictions.xml.
            validations.Load(Path.Combine(Path.GetDirectoryName(Me._pgmdirPath), "ValidationsAndRestrictions.xml"))
            main = validations.DocumentElement
            ' The XPath is absolute, so fields are gathered from every Form element in the file
            ' into one dictionary keyed only by field name.
            nodes = main.SelectNodes("/ValidationsAndRestrictions/Forms/Form/Fields/Field")


            If Not nodes Is Nothing Then
                Trace.WriteLine("Validation Node Count = " & nodes.Count.ToString())
                For Each _child As System.Xml.XmlNode In nodes
                    ' Each Field must carry name and maxLength attributes. maxLength is converted
                    ' from text implicitly, so a non-numeric value throws.
                    name = _child.Attributes("name").Value
                    validation = New FieldValidation
                    validation.MaxLength = _child.Attributes("maxLength").Value
                    With _child
                        ' Every child element read here must exist. A missing one throws, which
                        ' ends the loop, leaves a partial dictionary and skips the length step
                        ' below.
                        validation.FormatType = .SelectSingleNode("FormatType").InnerText
                        validation.LikePattern = .SelectSingleNode("Like").InnerText
                        validation.RegExPattern = .SelectSingleNode("RegEx").InnerText
                        validation.Message = .SelectSingleNode("Message").InnerText
                        ' Boolean.Parse accepts True or False in any letter case. An empty element
                        ' leaves the property at its default, and any other text throws.
                        If Not String.IsNullOrEmpty(.SelectSingleNode("ReplaceFailureDefault").InnerText) Then
                            validation.ReplaceFailureDefault = Boolean.Parse(.SelectSingleNode("ReplaceFailureDefault").InnerText)
                        End If
                        validation.ReplaceFailureDefaultValue = .SelectSingleNode("ReplaceFailureDefaultValue").InnerText
                        validation.ReplaceFailureOverrideValue = .SelectSingleNode("ReplaceFailureOverrideValue").InnerText
                        If Not String.IsNullOrEmpty(.SelectSingleNode("Uppercase").InnerText) Then
                            validation.Uppercase = Boolean.Parse(.SelectSingleNode("Uppercase").InnerText)
                        End If
                        If Not String.IsNullOrEmpty(.SelectSingleNode("Lowercase").InnerText) Then
                            validation.Lowercase = Boolean.Parse(.SelectSingleNode("Lowercase").InnerText)
                        End If

                    End With
                    ' Add throws on a duplicate name, so each field name may appear only once
                    ' across all forms in the file.
                    fieldValidations.Add(name, validation)
                    Trace.WriteLine("added validation for " & name)
                Next
            End If

            ' Lengths are applied only after every rule loads without error.
            Me.ApplyFieldLengthRestrictionsToForm()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
        End Try

        Trace.WriteLine("leaving LoadFormFieldValidations...")

    End Sub

    Public Sub LoadForm(fullPath As String, pdfType As PdfFormType)

        Trace.WriteLine("entering LoadForm...")
        Try

            Me.FilePath = fullPath
            ' _pgmdirPath is set to the PDF path itself, so the validation file is looked for in
            ' the PDF's folder.
            Me._pgmdirPath = fullPath
            Me._pdfFormType = pdfType

            ' Both paths and the form type are recorded before this check, but a missing file
            ' keeps the previous document on screen.
            If Not File.Exists(fullPath) Then
                Trace.WriteLine("[ERROR]:  " & fullPath & " not found, or does not exist.")
                Exit Try
            End If

            Trace.WriteLine("loading " & fullPath & "...")

            Me.pdfView4NetDisplay.Document = Nothing
            Dim tmpDocument As New PDFDocument
            tmpDocument.SerialNumber = Me.pdf4viewNet_serialNumber
            Me.m_libraryDocument = Nothing
            Me.m_libraryDocument = New O2S.Components.PDF4NET.PDFDocument(Me.FilePath)
            Me.m_libraryDocument.SerialNumber = Me.pdf4net_serialNumber
            tmpDocument.Load(Me.FilePath)
            Me.pdfView4NetDisplay.Document = tmpDocument

            ' Validation rules load only when validationsEnabled is set; otherwise the form shows
            ' without length limits.
            If Not Me.validationsEnabled Then
                Trace.WriteLine("field validations disabled")
                Exit Try
            End If

            Me.LoadFormFieldValidations()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
        End Try
        Trace.WriteLine("leaving LoadForm...")

    End Sub

    ''' <summary>
    ''' Unlike LoadForm, this loader never loads validations or sets a form type.
    ''' </summary>
    Public Sub LoadPDF(ByVal fullPath As String)
        Try
            Trace.WriteLine("entering LoadPDF...")
            Me.FilePath = fullPath
            Me._pgmdirPath = fullPath
            If File.Exists(fullPath) Then
                Me.pdfView4NetDisplay.Document = Nothing
                Dim tmpDocument As New PDFDocument
                tmpDocument.SerialNumber = Me.pdf4viewNet_serialNumber
                Me.m_libraryDocument = Nothing
                Me.m_libraryDocument = New O2S.Components.PDF4NET.PDFDocument(Me.FilePath)
                Me.m_libraryDocument.SerialNumber = Me.pdf4net_serialNumber
                tmpDocument.Load(Me.FilePath)
                Me.pdfView4NetDisplay.Document = tmpDocument
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
        End Try
        Trace.WriteLine("leaving LoadPDF...")
    End Sub

    ''' <summary>
    ''' Both methods forward straight to the viewer, and pairing the begin and end calls is left to
    ''' the caller.
    ''' </summary>
    Public Sub BeginContentUpdate()
        Me.pdfView4NetDisplay.BeginContentUpdate()
    End Sub

    Public Sub EndContentUpdate()
        Me.pdfView4NetDisplay.EndContentUpdate()
    End Sub

    Public Sub RefreshDisplay()
        Me.pdfView4NetDisplay.Refresh()
    End Sub


    ''' <summary>
    ''' fileNames is a semicolon-separated list of paths. An empty entry, such as one from a
    ''' trailing semicolon, gives an empty path and stops the load with a message.
    ''' </summary>
    Public Sub MergeForms(fileNames As String, formType As PdfFormType)
        Dim files() As String
        Dim document As PDFDocument
        Dim br As BinaryReader
        Dim filedata() As Byte
        Dim fs As FileStream
        Dim ms As MemoryStream
        Dim file_Length As Long
        Dim fi As FileInfo

        Trace.WriteLine("entering MergeForms...")

        ' Both documents are cleared outside the Try, so they stay empty if any later step fails.
        Me.pdfView4NetDisplay.Document = Nothing
        Me.m_libraryDocument = Nothing

        Try

            Me._pdfFormType = formType
            document = New PDFDocument()
            document.SerialNumber = Me.pdf4viewNet_serialNumber

            files = fileNames.Split(";")

            Dim buffers As List(Of MemoryStream) = New List(Of MemoryStream)()
            ' Every source file is read fully into its own memory stream because the merge takes
            ' streams rather than paths.
            For Each _file In files
                fi = New FileInfo(_file)
                file_Length = fi.Length
                fs = New FileStream(_file, FileMode.Open, FileAccess.Read)
                br = New BinaryReader(fs)
                filedata = br.ReadBytes(file_Length)
                fs.Close()
                ms = New MemoryStream(filedata, 0, filedata.Length)
                ms.Write(filedata, 0, filedata.Length)
                buffers.Add(ms)
            Next

            Using msNewFile As MemoryStream = New MemoryStream()
                O2S.Components.PDF4NET.PDFFile.PDFFile.SerialNumber = Me.pdf4net_serialNumber
                ' The merged output goes to an in-memory stream, so no temporary file is written,
                ' unlike the two-year W4 path.
                O2S.Components.PDF4NET.PDFFile.PDFFile.MergeFiles(msNewFile, buffers.ToArray())

                document.Load(msNewFile)
                Me.pdfView4NetDisplay.Document = document

                ' The library document is built from the same merged stream that the viewer
                ' document was loaded from.
                Me.m_libraryDocument = New O2S.Components.PDF4NET.PDFDocument(msNewFile)

            End Using

            ' The source buffers are closed only after the merge and both loads finish.
            For Each ms In buffers
                ms.Close()
            Next


            If Not Me.validationsEnabled Then
                Trace.WriteLine("field validations disabled")
            Else
                ' When enabled, validations reload from the folder in _pgmdirPath, which this
                ' method leaves as set by the previous load.
                Me.LoadFormFieldValidations()
            End If

            Trace.WriteLine("leaving MergeForms...")

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
        End Try

    End Sub

    ''' <summary>
    ''' This does the same in-memory merge as MergeForms, but it sets no form type and loads no
    ''' validations.
    ''' </summary>
    Public Sub LoadMultiplePDF(multifileNames As String)
        Dim files() As String
        Dim document As PDFDocument
        Dim br As BinaryReader
        Dim filedata() As Byte
        Dim fs As FileStream
        Dim ms As MemoryStream
        Dim file_Length As Long
        Dim fi As FileInfo
        ' The viewer is cleared before the file list is parsed, so even a bad list leaves it
        ' empty.
        Me.pdfView4NetDisplay.Document = Nothing
        document = New PDFDocument()
        document.SerialNumber = Me.pdf4viewNet_serialNumber

        Me.m_libraryDocument = Nothing

        files = multifileNames.Split(";")

        Dim buffers As List(Of MemoryStream) = New List(Of MemoryStream)()

        Try
            For Each _file In files
                fi = New FileInfo(_file)
                file_Length = fi.Length
                fs = New FileStream(_file, FileMode.Open, FileAccess.Read)
                br = New BinaryReader(fs)
                filedata = br.ReadBytes(file_Length)
                fs.Close()
                ms = New MemoryStream(filedata, 0, filedata.Length)
                ms.Write(filedata, 0, filedata.Length)
                buffers.Add(ms)
            Next

            Using msNewFile As MemoryStream = New MemoryStream()
                O2S.Components.PDF4NET.PDFFile.PDFFile.SerialNumber = Me.pdf4net_serialNumber
                O2S.Components.PDF4NET.PDFFile.PDFFile.MergeFiles(msNewFile, buffers.ToArray())

                document.Load(msNewFile)
                Me.pdfView4NetDisplay.Document = document

                'set library
                Me.m_libraryDocument = New O2S.Components.PDF4NET.PDFDocument(msNewFile)

            End Using

            For Each ms In buffers
                ms.Close()
            Next

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
        End Try

    End Sub

    Public Sub OpenDocument()
        Dim dialog As OpenFileDialog
        Dim document As PDFDocument
        Try
            dialog = New OpenFileDialog()
            dialog.Filter = "PDF Files|*.pdf|All Files|*.*"
            dialog.FilterIndex = 0

            ' Cancelling the dialog leaves both the viewer and the library document unchanged.
            If dialog.ShowDialog() = DialogResult.OK Then
                document = New PDFDocument()
                document.SerialNumber = Me.pdf4viewNet_serialNumber
                ' The library document is replaced before the viewer document is loaded. If the
                ' viewer load fails, the two can refer to different files.
                Me.m_libraryDocument = Nothing
                Me.m_libraryDocument = New O2S.Components.PDF4NET.PDFDocument(dialog.FileName)
                Me.m_libraryDocument.SerialNumber = Me.pdf4net_serialNumber
                Me.FilePath = dialog.FileName
                document.Load(dialog.FileName)

                'This code is used to display the PDF document in the PDFView4NET control without dispolsing the
                'PDF4NET document created earlier. Very useful for view only applications.
                pdfView4NetDisplay.Document = document

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
        End Try
    End Sub

    Public Sub SavePDFDocument()
        Dim dialog As SaveFileDialog
        Try
            dialog = New SaveFileDialog()
            dialog.Filter = "PDF Files|*.pdf|All Files|*.*"
            dialog.FilterIndex = 0

            If dialog.ShowDialog() = DialogResult.OK Then
                ' This saves the viewer's document, not m_libraryDocument. With nothing loaded,
                ' Document is Nothing, and the resulting exception is reported as a message box.
                pdfView4NetDisplay.Document.Save(dialog.FileName)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _errorMessageTitle)
        End Try
    End Sub

End Class
