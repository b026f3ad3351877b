Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports O2S.Components.PDF4NET.Forms
Imports O2S.Components.PDF4NET
Imports O2S.Components.PDFView4NET
Imports O2S.Components.PDFRender4NET
Imports O2S.Components.PDF4NET.IO

<Global.Microsoft.VisualBasic.ComClass(VelreLorInterop.ClassId, VelreLorInterop.InterfaceId, VelreLorInterop.EventsId)> _
Partial Public Class VelreLorInterop
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso (Not components Is Nothing) Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VelreLorInterop))
        Me.pdfView4NetDisplay = New O2S.Components.PDFView4NET.PDFPageView()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.tsbOpenFile = New System.Windows.Forms.ToolStripButton()
        Me.tsbSaveFile = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbNextPage = New System.Windows.Forms.ToolStripButton()
        Me.tsbPreviousPage = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbPrintPDF = New System.Windows.Forms.ToolStripButton()
        Me.PrintPreviewDialog = New System.Windows.Forms.PrintPreviewDialog()
        Me.printDocument = New System.Drawing.Printing.PrintDocument()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'pdfView4NetDisplay
        '
        Me.pdfView4NetDisplay.AccessibleRole = System.Windows.Forms.AccessibleRole.Client
        Me.pdfView4NetDisplay.AutoScroll = True
        Me.pdfView4NetDisplay.AutoValidate = System.Windows.Forms.AutoValidate.Disable
        Me.pdfView4NetDisplay.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.pdfView4NetDisplay.DefaultEllipseAnnotationBorderWidth = CType(1, Double)
        Me.pdfView4NetDisplay.DefaultInkAnnotationWidth = CType(1, Double)
        Me.pdfView4NetDisplay.DefaultRectangleAnnotationBorderWidth = CType(1, Double)
        Me.pdfView4NetDisplay.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pdfView4NetDisplay.DownscaleLargeImages = False
        Me.pdfView4NetDisplay.EnableRepeatedKeys = False
        Me.pdfView4NetDisplay.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pdfView4NetDisplay.ForeColor = System.Drawing.Color.Black
        Me.pdfView4NetDisplay.FormFieldHighlightColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.pdfView4NetDisplay.Location = New System.Drawing.Point(0, 0)
        Me.pdfView4NetDisplay.Name = "pdfView4NetDisplay"
        Me.pdfView4NetDisplay.PageDisplayLayout = O2S.Components.PDFView4NET.PDFPageDisplayLayout.OneColumn
        Me.pdfView4NetDisplay.PageNumber = 0
        Me.pdfView4NetDisplay.RenderingProgressColor = System.Drawing.Color.Empty
        Me.pdfView4NetDisplay.RenderingProgressDisplay = O2S.Components.PDFView4NET.PDFRenderingProgressDisplayMode.InvertImage
        Me.pdfView4NetDisplay.RequiredFormFieldHighlightColor = System.Drawing.Color.Transparent
        Me.pdfView4NetDisplay.ScrollPosition = New System.Drawing.Point(0, 0)
        Me.pdfView4NetDisplay.Size = New System.Drawing.Size(233, 190)
        Me.pdfView4NetDisplay.SubstituteFonts = Nothing
        Me.pdfView4NetDisplay.TabIndex = 0
        Me.pdfView4NetDisplay.WorkMode = O2S.Components.PDFView4NET.UserInteractiveWorkMode.Standard
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbOpenFile, Me.tsbSaveFile, Me.ToolStripSeparator1, Me.tsbNextPage, Me.tsbPreviousPage, Me.ToolStripSeparator2, Me.tsbPrintPDF})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(233, 25)
        Me.ToolStrip1.TabIndex = 1
        Me.ToolStrip1.Text = "ToolStrip1"
        Me.ToolStrip1.Visible = False
        '
        'tsbOpenFile
        '
        Me.tsbOpenFile.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbOpenFile.Image = My.Resources.Resources.fileopen16
        Me.tsbOpenFile.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbOpenFile.Name = "tsbOpenFile"
        Me.tsbOpenFile.Size = New System.Drawing.Size(23, 22)
        Me.tsbOpenFile.Text = "Open File"
        '
        'tsbSaveFile
        '
        Me.tsbSaveFile.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbSaveFile.Image = My.Resources.Resources.filesave16
        Me.tsbSaveFile.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbSaveFile.Name = "tsbSaveFile"
        Me.tsbSaveFile.Size = New System.Drawing.Size(23, 22)
        Me.tsbSaveFile.Text = "Save File As"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'tsbNextPage
        '
        Me.tsbNextPage.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbNextPage.Image = My.Resources.Resources.nextPage
        Me.tsbNextPage.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbNextPage.Name = "tsbNextPage"
        Me.tsbNextPage.Size = New System.Drawing.Size(23, 22)
        Me.tsbNextPage.Text = "Next Page"
        '
        'tsbPreviousPage
        '
        Me.tsbPreviousPage.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbPreviousPage.Image = My.Resources.Resources.previousPage
        Me.tsbPreviousPage.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbPreviousPage.Name = "tsbPreviousPage"
        Me.tsbPreviousPage.Size = New System.Drawing.Size(23, 22)
        Me.tsbPreviousPage.Text = "Previous Page"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'tsbPrintPDF
        '
        Me.tsbPrintPDF.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbPrintPDF.Image = My.Resources.Resources.Print
        Me.tsbPrintPDF.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbPrintPDF.Name = "tsbPrintPDF"
        Me.tsbPrintPDF.Size = New System.Drawing.Size(23, 22)
        Me.tsbPrintPDF.Text = "Print"
        '
        'PrintPreviewDialog
        '
        Me.PrintPreviewDialog.AutoScrollMargin = New System.Drawing.Size(0, 0)
        Me.PrintPreviewDialog.AutoScrollMinSize = New System.Drawing.Size(0, 0)
        Me.PrintPreviewDialog.ClientSize = New System.Drawing.Size(400, 300)
        Me.PrintPreviewDialog.Document = Me.printDocument
        Me.PrintPreviewDialog.Enabled = True
        Me.PrintPreviewDialog.Icon = CType(resources.GetObject("PrintPreviewDialog.Icon"), System.Drawing.Icon)
        Me.PrintPreviewDialog.Name = "PrintPreviewDialog"
        Me.PrintPreviewDialog.Visible = False
        '
        'VelreLorInterop
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.AutoSize = True
        Me.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.Controls.Add(Me.pdfView4NetDisplay)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Name = "VelreLorInterop"
        Me.Size = New System.Drawing.Size(233, 190)
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pdfView4NetDisplay As O2S.Components.PDFView4NET.PDFPageView
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents tsbOpenFile As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbSaveFile As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbNextPage As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbPreviousPage As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbPrintPDF As System.Windows.Forms.ToolStripButton
    Friend WithEvents PrintPreviewDialog As System.Windows.Forms.PrintPreviewDialog
    Friend WithEvents printDocument As System.Drawing.Printing.PrintDocument

#Region "Pdf4Net InteropUserControl"

    Public Sub New()
        MyBase.New()

        ' This InteropUserControl is provided to make it possible to
        ' quickly re-use existing Windows Forms Controls via ActiveX / COM
        ' This is achieved by making this InteropUserControl a host for the existing
        ' Windows Forms control within it.

        InitializeComponent()

        ' Runs after InitializeComponent, so any create-time logic already finds the viewer and
        ' toolstrip in place.
        OnCreateControl()

    End Sub
#Region " COM Registration "

    ' This function is called when registering the assembly for COM.
    ' The code in this function creates the HKEY_CLASSES_ROOT\CLSID\{PROGID}\Control
    ' key in the registry.  This key is required for all Windows Forms
    ' Controls.
    <ComRegisterFunction(), EditorBrowsable(EditorBrowsableState.Never)> _
    Private Shared Sub Register(ByVal t As Type)
        ' Because of ComRegisterFunction, registration calls this method with the type being
        ' registered. COM registration requires the method to stay Shared and take a single Type
        ' argument.
        ComRegistration.RegisterControl(t)
    End Sub

    ' This function is called when COM is unregistering this assembly.
    ' This function deletes the registry keys created in the register
    ' function.
    <EditorBrowsable(EditorBrowsableState.Never), ComUnregisterFunction()> _
    Private Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub

#End Region

    Private fieldValidations As Dictionary(Of String, FieldValidation) = Nothing
    Private validations As XmlDocument = Nothing

    ''' <summary>
    ''' Flag which controls whether NOT to perform validations if false
    ''' </summary>
    Private validationsEnabled As Boolean = True
    ''' <summary>
    '''  Used to set the title of the error dialog if a validation fails
    ''' </summary>
    Private _errorMessageTitle As String = "Validation Error"
    ''' <summary>
    ''' Defaults to NONE until the host sets PDFFormType.
    ''' </summary>
    Private _pdfFormType As PdfFormType = PdfFormType.NONE

    ''' <summary>
    ''' These three GUIDs are the COM identity of the control, its interface and its event
    ''' interface. Existing COM hosts bind to these values, so changing any of them breaks every
    ''' host that was built against or registered with the old ones.
    ''' </summary>
    Public Const ClassId As String = "851ade77-4e48-4a21-9c48-63a23a2e5af7"
    Public Const InterfaceId As String = "2d7ff57d-f63d-4ccc-bad6-8d1b1d0de528"
    Public Const EventsId As String = "b04a05b5-5caa-42ae-af0d-5e711ab7b07e"

    Private _pdfFormFields As List(Of O2S.Components.PDF4NET.Forms.PDFField)
    Private pdf4vbFormFieldWidgets As FormFieldWidgets = New FormFieldWidgets()
    ''' <summary>
    ''' Shared, so a single semaphore is used by every instance of this control in the process.
    ''' </summary>
    Private Shared _pool As System.Threading.Semaphore
    Private pdfFile As O2S.Components.PDFRender4NET.PDFFile
    Private currentPage As Integer
    Private noPage2Print As Integer
    Private W4_yearSelected As Integer
    Private highLightColor As Color = Color.FromArgb(204, 215, 225)
    ''' <summary>
    ''' Copying the ARGB value fixes the color when the control is constructed. Later changes to the
    ''' system ControlDark color do not affect it.
    ''' </summary>
    Private blockColor As Color = Color.FromArgb(SystemColors.ControlDark.ToArgb())
    Private pdf4net_serialNumber As String = "PDF4NET-SERIAL-PLACEHOLDER"
    Private pdf4viewNet_serialNumber As String = "PDFVIEW4NET-SERIAL-PLACEHOLDER"
    ''' <summary>
    ''' The leading backslash means the name is meant to be appended to a folder path that has no
    ''' trailing separator. For example, "C:\Forms" &amp; "\1040ES.PDF" gives "C:\Forms\1040ES.PDF".
    ''' Path.Combine would instead treat the name as rooted and drop the folder.
    ''' </summary>
    Private W4_PDF_Current As String = "\W4_CurrentYear.pdf"
    Private W4_PDF_Future As String = "\W4_FutureYear.pdf"
    Private ES1040_PDF As String = "\1040ES.PDF"
    Private ES1041_PDF As String = "\1041ES.PDF"
    Private W4_XMLPath As String = "\W4_FieldKeys.xml"
    Private ES1040_XMLPath As String = "\PaymentVoucher_FieldKeys.xml"
    ''' <summary>
    ''' Starts empty, not Nothing, so it can be added to or searched without a null check.
    ''' </summary>
    Private ReadOnlyFieldsList As List(Of String) = New List(Of String)()
    ''' <summary>
    ''' Starts True, so a field counts as valid until a check says otherwise.
    ''' </summary>
    Private _isValidField As Boolean = True
    Private m_libraryDocument As O2S.Components.PDF4NET.PDFDocument
    Private _fileName As String
    Private _filePath As String
    Private _pgmdirPath As String

    Public Property ErrorMessageTitle() As String
        Get
            Return _errorMessageTitle
        End Get
        Set(ByVal value As String)
            ' No check is made here, so Nothing or an empty string is stored as given.
            _errorMessageTitle = value
        End Set
    End Property

    Public Property EnableFormFieldValidations() As Boolean
        Get
            Return validationsEnabled
        End Get
        Set(ByVal value As Boolean)
            validationsEnabled = value
        End Set
    End Property

    Public Property PDFFormType() As PdfFormType
        Get
            Return _pdfFormType
        End Get
        Set(ByVal value As PdfFormType)
            _pdfFormType = value
        End Set
    End Property

#Region "Methods Exposed by Interop "
#Region "Events"
    'Events must be defined as shown above.  Due to VB restrictions, this does not include
    'Exit, DbClick, etc...
    'This Restriction does NOT apply to C#.  Please look at the associated C# InteropUserControl for this InteropUsercontrol
    'for an example on how to add Anything as an event
    'You may also use delegates as an option here.  
    'Please look at the associated C# Interop Source file.
    <DispId(1)> Public Shadows Event Click As ClickEventHandler
    <DispId(2)> Public Event DblClick As DblClickEventHandler

    Private Sub InteropUserControl_Click(ByVal sender As Object, _
                                         ByVal e As EventArgs) Handles MyBase.Click
        ' The event is raised with no arguments so that COM event sinks receive a plain,
        ' parameterless Click.
        RaiseEvent Click()
    End Sub

    Private Sub InteropUserControl_DoubleClick(ByVal sender As Object, _
                                               ByVal e As EventArgs) Handles Me.DoubleClick
        RaiseEvent DblClick()
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Redeclared here so the member shows up on the COM class interface. It only forwards to the
    ''' base property.
    ''' </summary>
    Public Shadows Property Visible() As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Visible = Value
        End Set
    End Property

    Public Shadows Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Enabled = Value
        End Set
    End Property

    Public Property ForegroundColor() As Integer
        Get
            ' COM hosts pass colors as OLE color integers, so both directions convert between that
            ' form and System.Drawing.Color.
            Return ActiveXControlHelpers.GetOleColorFromColor(ForeColor)
        End Get
        Set(ByVal Value As Integer)
            ForeColor = ActiveXControlHelpers.GetColorFromOleColor(Value)
        End Set

    End Property

    Public Property BackgroundColor() As Integer
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(BackColor)
        End Get
        Set(ByVal Value As Integer)
            BackColor = ActiveXControlHelpers.GetColorFromOleColor(Value)
        End Set
    End Property

    Public Overrides Property BackgroundImage() As System.Drawing.Image
        Get
            ' The getter always returns Nothing, whatever was assigned.
            Return Nothing
        End Get
        Set(ByVal value As System.Drawing.Image)
            If value IsNot Nothing Then
                MsgBox _
                    ( _
                        "Setting the background image of an Interop UserControl is not supported, please use a PictureBox instead.", _
                        MsgBoxStyle.Information, _
                        Nothing _
                    )
            End If
            ' The base image is cleared even when a non-null image was passed, so the setter never
            ' leaves a background image in place.
            MyBase.BackgroundImage = Nothing
        End Set
    End Property
#End Region

#Region "Methods"

    Public Overrides Sub Refresh()

        MyBase.Refresh()
    End Sub
#End Region

    Private Sub UserControl_LostFocus(ByVal sender As Object, _
                                      ByVal e As EventArgs) Handles Me.LostFocus

        ActiveXControlHelpers.HandleFocus(Me)
    End Sub

#End Region


    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags:=System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As Message)

        ' When a Control is first clicked or Tabbed to for keyposition, 
        ' the OnEnter event is expected to fire automatically.  Unfortunately,
        ' with ActiveX / Interop Win Control hosting, This is not the case.
        ' We need to handle the Windows Message and fire the OnEnter manually.
        If m.Msg = &H7 Then
            ' The WM_SETFOCUS Message is a Windows Forms
            ' Message that indicates this control is being visited.
            ' See Message Type (WM_SETFOCUS) -
            ' http://msdn.microsoft.com/library/default.asp?url=/library/en-us/winui/winui/windowsuserinterface/windowing/windows/windowreference/windowmessages/wm_setfocus.asp

            ' With Interop / ActiveX,  WM_SETFOCUS fires twice in a 'hand off' 
            ' between the InteropUserControl and the WinForms Control inside it.
            ' We are basically handling the 'special' case above that occurs when focus
            ' is moving between the Interop / ActiveX control and the Winforms control.
            Me.OnEnter(New EventArgs)

        ElseIf m.Msg = &H210 Then
            ' The WM_PARENTNOTIFY Message is a Windows Forms
            ' Message that indicates I have a Child Control 
            ' or posting.  This Message is passed Down to Child Controls
            ' See Message Type (WM_PARENTNOTIFY) -
            ' http://msdn.microsoft.com/library/default.asp?url=/library/en-us/winui/winui/windowsuserinterface/windowing/windows/windowreference/windowmessages/wm_parentnotify.asp

            'wParam values which mean a focus handoff is happening.  Detect this
            ' in the Parent and Raise OnEnter()
            If m.WParam.ToInt32 = &H201 OrElse _
               m.WParam.ToInt32 = &H204 Then
                ' A left or right mouse-button press on a child control arrives here as a parent
                ' notification. Enter is raised only when focus is not already inside this
                ' control, so clicking between child controls does not fire Enter again.
                If Not Me.ContainsFocus Then
                    Me.OnEnter(New EventArgs)
                End If

            End If
        ElseIf m.Msg = &H2 Then
            ' When the parent is getting destroyed, make sure we get cleaned up too
            If Not Me.IsDisposed Then
                If Me.Disposing Then
                End If
            End If
        End If

        ' The base WndProc always runs after the special handling, so no message is swallowed
        ' here.
        MyBase.WndProc(m)

    End Sub

    Private Sub InteropUserControl_ControlAdded(ByVal sender As Object, _
                         ByVal e As System.Windows.Forms.ControlEventArgs) _
         Handles MyBase.ControlAdded

        ' Fix Validation on 'contained' Windows Control .
        ' See Common FAQ item 'Validation Problems / Notes Explained' or
        ' ActiveXControlHelpers.WireUpHandlers for the full explanation.
        ActiveXControlHelpers.WireUpHandlers(e.Control, AddressOf Me.ValidationHandler)

    End Sub

    'Needed to 'Fix' Validation on Windows Control nested inside the InteropUserControl
    ' This code has to be in the final class, and not in a
    '  base clase because the WMFocus message firing is unstable or duplicates.
    ' each Winform Control has to proxy the Interop UserControl in order for the
    ' Handlers to run correctly.

    ''' <summary>
    ''' Handles Validation Problems by first ensuring the Validation Handlers run correctly.
    ''' </summary>
    ''' <remarks>
    '''   Some background information is in order on the problem & solution.  In Winforms, The Validating and Validated
    '''   logic is contained in the UserControl object itself, however
    '''   in addition to calling Validated etc.., the Validating framework has been
    '''   extended to include Cascade Focus to Controls Contained in the
    '''   UserControl.  
    '''   <para>When hosting ActiveX,   Visiting another Control inside the Interop will
    '''         not trigger the UserControl.Validating logic due to a bug in the ActiveX
    '''         hosting code.  To correct this, we call ValidateControl and ValidateChildren in the HostPage on the
    '''         innerUserControl to fix this and make Validation work for Windows Controls
    '''         inside the UserControl</para>
    ''' </remarks>
    Friend Sub ValidationHandler(ByVal sender As Object, ByVal e As EventArgs)
        ' Attempting to do this while the focus is still inside the control
        ' when lost will cause Winforms ValidationCode to fire early. 
        If Me.ContainsFocus Then Return

        'Faking a LostFocus in the Interop Control requires some work outside the WinformsControl
        '  The Interop UserControl underneath needs to have its OnLeave event called before we can 
        '  run our focus logic.

        Me.OnLeave(e)

        ' When CausesValidation is False, only Leave is raised and neither Validating nor
        ' Validated fires.
        If Me.CausesValidation Then
            'First time through, we can proxy the parents event to ensure the
            ' rest of the validation code fires at the same relative time and in the
            ' same place that it would in a Winforms hosted app.
            Dim cea As New System.ComponentModel.CancelEventArgs
            ' Validating is raised on this control itself so that handlers attached by the host
            ' run at the point where a normal Windows Forms parent would run them.
            Me.OnValidating(cea)

            If cea.Cancel AndAlso Not Me.ActiveControl Is Nothing Then
                ' If a handler cancels, focus goes back to the child that had it, and Validated is
                ' not raised.
                Me.ActiveControl.Focus()

            Else
                ' According to the Framework Guidlines, we now need to 'Visit' the 
                ' WinForms Control inside the UserControl and call Focus() to Set the Focus
                ' and Cascade the Focus in the WinForms to the Interop UserControl parents
                '
                ' The order in which this needs to happen is:
                ' 1. UserControl.LostFocus
                ' 2. Winforms Control.Leave
                ' 3. Winforms Control.LostFocus 
                ' 4. UserControl.Leave


                ' 5. UserControl.Validating
                ' 6. WinForms Control.Validating
                '    Handled by MoveFocusIntoForms and ReadyToValidateForms, which fire the
                '    Winforms events at the appropriate times.

                ' Steps 7 - 9 are more complex and necessitate the need for coding in 
                ' the final UserControl class.  This is because when Focus Follows the
                ' Interop UserControl inwards, there is a second firing of WM_SetFocus.  We handle
                ' these conditions in the UserControl in code above (very confusing).
                ' 7. WinForms Control.Enter
                ' 8. WinForms Control.GotFocus           
                ' 9. UserControl.GotFocus
                ' 10. UserControl.Entered

                OnValidated(e)
                'Handled by MoveFocusIntoForms and ReadyToValidateForms, which fire the
                ' Winforms events at the appropriate times.

            End If
        End If

    End Sub

#End Region

#Region "Added for PDF4NET"

    Friend ReadOnly Property LibraryDocument() As O2S.Components.PDF4NET.PDFDocument
        Get
            ' Nothing until a library document has been assigned.
            Return m_libraryDocument
        End Get
    End Property

    Friend ReadOnly Property DisplayDocument() As O2S.Components.PDFView4NET.PDFDocument
        Get
            ' Returns the viewer's own document object, so any change made through it shows up in
            ' the display.
            Return Me.pdfView4NetDisplay.Document
        End Get
    End Property

    Public Property FileName() As String
        Get
            Return _fileName
        End Get
        Set(ByVal value As String)
            ' Stored exactly as given, with no check that the file or path exists.
            _fileName = value
        End Set
    End Property
    Public Property FilePath() As String
        Get
            Return _filePath
        End Get
        Set(ByVal value As String)
            _filePath = value
        End Set
    End Property
    Public Property PGMDIR_Path() As String
        Get
            Return _pgmdirPath
        End Get
        Set(ByVal value As String)
            _pgmdirPath = value
        End Set
    End Property
    '*************************************************************
    Dim _pdfFields As New Dictionary(Of String, String)
    Dim _pdfFieldsList As IList(Of String)
    Dim W4_YearList As ArrayList = New ArrayList

    Public Property W4_YearLoop() As ArrayList
        Get
            ' The live list is returned, so changes the host makes to it affect this control
            ' directly. The setter replaces the reference rather than copying the items.
            Return W4_YearList
        End Get
        Set(ByVal value As ArrayList)
            W4_YearList = value
        End Set

    End Property
    '************************************************************
    Dim invalidFieldError As String = Nothing
    Dim ms_Temp As New IO.MemoryStream()
    Dim _pdfFormFieldsList As List(Of O2S.Components.PDF4NET.Forms.PDFField)
    Dim _formattedFieldValue As String

#End Region

End Class
