Imports System.Drawing
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

''' <summary>COM hosting.</summary>
Public Class ComTests

    ''' <summary>
    ''' Finds, by reflection, the static non-public methods marked with the COM register and
    ''' unregister attributes. It calls each with the control's type, as COM registration does.
    ''' Registering must create the Control subkey under the class's CLSID, and unregistering must
    ''' remove it again.
    ''' </summary>
    <Fact>
    Public Sub RegistrationCreatesAndUnregistrationDeletesTheControlKey()
        Dim control As Type = GetType(VelreLorInterop)
        ' Single throws when no method, or more than one, carries the attribute, so the test also
        ' requires exactly one register and one unregister method.
        Dim registrar = Function(attribute As Type) control.GetMethods(BindingFlags.Static Or BindingFlags.NonPublic).Single(Function(m) m.IsDefined(attribute))
        Dim key As String = "CLSID\{" & VelreLorInterop.ClassId & "}\Control"
        ' The target is Nothing because the methods are static; they write under
        ' HKEY_CLASSES_ROOT, so the test needs rights to change that hive.
        registrar(GetType(ComRegisterFunctionAttribute)).Invoke(Nothing, {control})
        Assert.NotNull(Registry.ClassesRoot.OpenSubKey(key))
        registrar(GetType(ComUnregisterFunctionAttribute)).Invoke(Nothing, {control})
        Assert.Null(Registry.ClassesRoot.OpenSubKey(key))
        ' Unregistering removes only the Control subkey; the CLSID key itself must still open
        ' afterwards.
        Assert.NotNull(Registry.ClassesRoot.OpenSubKey("CLSID\{" & VelreLorInterop.ClassId & "}"))
    End Sub

    ''' <summary>
    ''' Pins the COM event contract that hosts bind to: the nested source interface's GUID, its
    ''' naming by ComSourceInterfaces, seven fixed DispIds and the parameter names of
    ''' OnFieldValueChange.
    ''' </summary>
    <Fact>
    Public Sub TheEventInterfaceKeepsItsGuidDispIdsAndParameters()
        ' GetNestedType with only a name searches public nested types, so the event interface must
        ' stay public and nested under the control.
        Dim events As Type = GetType(VelreLorInterop).GetNestedType("__VelreLorInterop")
        Assert.Equal(New Guid(VelreLorInterop.EventsId), events.GUID)
        Assert.Equal(events.FullName, GetType(VelreLorInterop).GetCustomAttribute(Of ComSourceInterfacesAttribute)().Value)
        Dim names As String() = {"Click", "DblClick", "OnFieldButtonPressed", "OnValidationFailure", "OnFormFieldEndEdit", "OnFieldValueChange", "FieldKeyDown"}
        ' The nth name must carry DispId n, so reordering or renumbering fails; for example
        ' OnFieldValueChange must stay at 6.
        Assert.Equal({1, 2, 3, 4, 5, 6, 7}, names.Select(Function(n) events.GetMethod(n).GetCustomAttribute(Of DispIdAttribute)().Value))
        Assert.Equal({"isChanged", "updatedKey"}, events.GetMethod("OnFieldValueChange").GetParameters().Select(Function(p) p.Name))
    End Sub

    ''' <summary>
    ''' BackgroundColor and ForegroundColor hold colours with red in the low byte: &amp;HFF reads
    ''' back as Color.Red, and Color.Blue is written out as &amp;HFF0000.
    ''' </summary>
    <Fact>
    Public Sub ColoursClicksImageAndHandleAsAComHostSeesThem()
        Using host As New Host()
            host.Control.BackgroundColor = &HFF
            Assert.Equal(Color.Red.ToArgb(), host.Control.BackColor.ToArgb())
            host.Control.ForeColor = Color.Blue
            Assert.Equal(&HFF0000, host.Control.ForegroundColor)
            ' Setting a background image is refused; the property stays Nothing and exactly one
            ' message box is shown.
            host.Control.BackgroundImage = New Bitmap(1, 1)
            Assert.Null(host.Control.BackgroundImage)
            Assert.Single(host.Messages)
            AddHandler host.Control.Click, Sub() host.Events.Add("Click")
            AddHandler host.Control.DblClick, Sub() host.Events.Add("DblClick")
            ' OnClick and OnDoubleClick are protected, so reflection raises them as Windows Forms
            ' would; the control's Click and DblClick handlers must each run once, in that order.
            GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(host.Control, {EventArgs.Empty})
            GetType(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(host.Control, {EventArgs.Empty})
            Assert.Equal({"Click", "DblClick"}, host.Events)
            Assert.Equal(host.Control.Handle, host.Control.Hwnd())
        End Using
    End Sub

    ''' <summary>
    ''' Typing into a field and then focusing the host's own box must raise Leave, Validating and
    ''' Validated twice, once from Windows Forms and once relayed.
    ''' </summary>
    <Fact>
    Public Sub LeavingAFieldForTheHostRelaysLeaveAndValidation()
        Using host As New Host()
            host.Control.LoadPDF(host.FilePath("1040ES.PDF"))
            AddHandler host.Control.Leave, Sub() host.Events.Add("Leave")
            AddHandler host.Control.Validating, Sub() host.Events.Add("Validating")
            AddHandler host.Control.Validated, Sub() host.Events.Add("Validated")
            ' Type focuses the box, sets its text, then moves focus to HostBox, pumping messages
            ' after each focus change so the focus events actually fire.
            host.Type("1040ESAddress_1", "1 Main St")
            ' Windows Forms raises the first three itself here; the relay from the box's LostFocus adds the rest.
            Assert.Equal({"Leave", "Validating", "Validated", "Leave", "Validating", "Validated"}, host.Events.Where(Function(e) Not e.Contains("_")))
        End Using
    End Sub

End Class
