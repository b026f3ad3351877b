Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The control as the example host creates it (a window with a docked VelreLorInterop), a copy of
''' src/Forms in a temporary folder, and the answers to the control's modal boxes and dialogs.
''' </summary>
Public Class Host
    Implements IDisposable

    Public ReadOnly Window As New Form()
    Public ReadOnly Control As New VelreLorInterop() With {.Dock = DockStyle.Fill}
    ''' <summary>A box of the host's own on the window, where focus goes when a field is left.</summary>
    Public ReadOnly HostBox As New TextBox() With {.Dock = DockStyle.Bottom}
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "velrelor-" & Guid.NewGuid().ToString("N"))
    ''' <summary>The text of each message box the control showed, closed as a user would.</summary>
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Events As New List(Of String)
    ''' <summary>What the next file dialog gets typed into its file name box; Nothing cancels it.</summary>
    Public FileAnswer As String
    ''' <summary>Run when a print preview shows, before it is printed and closed.</summary>
    Public OnPreview As Action
    Private ReadOnly answerer As New Timer() With {.Interval = 100}

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Dim forms As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Forms")
        For Each file As String In Directory.GetFiles(forms)
            IO.File.Copy(file, Path.Combine(Folder, Path.GetFileName(file)))
        Next
        Window.Controls.Add(Control)
        Window.Controls.Add(HostBox)
        AddHandler Control.OnFormFieldEndEdit, Sub(key, value) Events.Add("OnFormFieldEndEdit " & key & "=" & value)
        AddHandler Control.OnFieldValueChange, Sub(changed, key) Events.Add("OnFieldValueChange " & changed & " " & key)
        AddHandler Control.FieldKeyDown, Sub(key, value) Events.Add("FieldKeyDown " & key & "=" & value)
        AddHandler Control.OnValidationFailure, Sub(key, message) Events.Add("OnValidationFailure " & key & ": " & message)
        AddHandler Control.OnFieldButtonPressed, Sub(key) Events.Add("OnFieldButtonPressed " & key)
        AddHandler answerer.Tick, AddressOf Answer
        answerer.Start()
        Window.Show()
    End Sub

    Public Function FilePath(name As String) As String
        Return Path.Combine(Folder, name)
    End Function

    ''' <summary>Lets the window handle its pending messages.</summary>
    Public Sub Pump()
        For i As Integer = 1 To 5
            Application.DoEvents()
        Next
    End Sub

    Public ReadOnly Property Viewer As O2S.Components.PDFView4NET.PDFPageView
        Get
            Return Control.Controls.OfType(Of O2S.Components.PDFView4NET.PDFPageView)().First()
        End Get
    End Property

    ''' <summary>The box the viewer shows for a field of the current page, or Nothing.</summary>
    Public Function Box(name As String) As Control
        Return AllControls(Viewer).FirstOrDefault(Function(c) c.Name = name)
    End Function

    ''' <summary>Types the text into a field's box and leaves it for the host's box, as a user would.</summary>
    Public Sub Type(name As String, text As String)
        Dim edit As Control = Box(name)
        edit.Focus()
        Pump()
        edit.Text = text
        HostBox.Focus()
        Pump()
    End Sub

    ''' <summary>Clicks a field's check box or button, as a user would.</summary>
    Public Sub Click(name As String)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Box(name), {EventArgs.Empty})
        Pump()
    End Sub

    ''' <summary>A field's value as PDFsharp reads it from a file: the text, or the check box state's name.</summary>
    Public Shared Function PdfValue(file As String, name As String) As String
        Using pdf As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(file, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
            Dim field As PdfSharp.Pdf.PdfDictionary = pdf.AcroForm.Fields(name)
            Dim value As PdfSharp.Pdf.PdfItem = field.Elements("/V")
            Return If(TypeOf value Is PdfSharp.Pdf.PdfName, value.ToString(), field.Elements.GetString("/V"))
        End Using
    End Function

    ''' <summary>A copy of the current-year W-4 whose first check box is the push button SpecifyBalanceDue.</summary>
    Public Function ButtonForm() As String
        Return Renamed("W4_CurrentYear.pdf", "taxpayerNameDiffers_CurrentYear", "SpecifyBalanceDue", 65536)
    End Function

    ''' <summary>A copy of a form in which one field has a new name, and the field flags given when they are not 0.</summary>
    Public Function Renamed(form As String, name As String, newName As String, Optional flags As Integer = 0) As String
        Dim file As String = FilePath(newName & ".pdf")
        If PdfSharp.Fonts.GlobalFontSettings.FontResolver Is Nothing Then
            PdfSharp.Fonts.GlobalFontSettings.FontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver()
        End If
        Using pdf As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(FilePath(form), PdfSharp.Pdf.IO.PdfDocumentOpenMode.Modify)
            Dim field As PdfSharp.Pdf.PdfDictionary = pdf.AcroForm.Fields(name)
            field.Elements.SetString("/T", newName)
            If flags <> 0 Then field.Elements.SetInteger("/Ff", flags)
            pdf.Save(file)
        End Using
        Return file
    End Function

    Private Sub Answer(sender As Object, e As EventArgs)
        For Each open As Form In Application.OpenForms.Cast(Of Form)().ToList()
            Dim kind As String = open.GetType().Name
            If kind = "MessageBoxForm" Then
                Messages.Add(CStr(open.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(open)))
                open.Close()
            ElseIf TypeOf open Is PrintPreviewDialog Then
                ' The user prints what the preview shows, to the default printer, and closes it.
                OnPreview?.Invoke()
                Dim document As Drawing.Printing.PrintDocument = CType(open, PrintPreviewDialog).Document
                document.PrintController = New Drawing.Printing.StandardPrintController()
                document.Print()
                open.Close()
            ElseIf open.AcceptButton IsNot Nothing AndAlso open IsNot Window Then
                ' A file dialog: type the name into its editable name box, then press its button.
                Dim nameBox As ComboBox = AllControls(open).OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown)
                If FileAnswer Is Nothing Then
                    open.CancelButton.PerformClick()
                Else
                    nameBox.Text = FileAnswer
                    open.AcceptButton.PerformClick()
                End If
            End If
        Next
    End Sub

    ''' <summary>Runs a print to the CUPS printer PDF and gives the text of the file cups-pdf writes under ~/PDF.</summary>
    Public Shared Function Printed(print As Action) As String
        Dim output As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        Directory.CreateDirectory(output)
        Dim before As String() = Directory.GetFiles(output)
        print()
        For i As Integer = 1 To 60
            Threading.Thread.Sleep(500)
            Dim made As String = Directory.GetFiles(output).Except(before).FirstOrDefault()
            If made IsNot Nothing Then
                Threading.Thread.Sleep(1000)
                Dim start As New Diagnostics.ProcessStartInfo("pdftotext", ControlChars.Quote & made & ControlChars.Quote & " -") With {.UseShellExecute = False, .RedirectStandardOutput = True}
                Using reader As Diagnostics.Process = Diagnostics.Process.Start(start)
                    Return reader.StandardOutput.ReadToEnd()
                End Using
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        answerer.Stop()
        Window.Close()
        Window.Dispose()
        Directory.Delete(Folder, True)
    End Sub
End Class
