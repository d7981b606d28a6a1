Imports System.Reflection

''' <summary>
''' Jobs 1 to 3: COM registration, the COM-facing surface, and focus and validation on a form.
''' </summary>
Public Class ControlTests

    ''' <summary>
    ''' Register and Unregister are non-public shared methods, so they are reached by reflection and
    ''' handed the type, the same call the example program makes.
    ''' </summary>
    Private Shared Sub CallComFunction(ByVal name As String)
        GetType(InteropConvert).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, New Object() {GetType(InteropConvert)})
    End Sub

    <Fact>
    Public Sub RegisteringForComMarksTheClassAsAnActiveXControlAndUnregisteringRemovesIt()
        ' The key name is built from ClassId in braces and upper case, which is the form
        ' ComRegistration makes from the type's GUID, so the keys are found only if ClassId and
        ' the type's GUID agree.
        Dim clsid As String = "CLSID\{" & InteropConvert.ClassId.ToUpper() & "}"
        ' The assembly's GuidAttribute is the value RegisterControl writes under TypeLib, after
        ' reformatting it in braces and upper case.
        Dim typeLib As String = GetType(InteropConvert).Assembly.GetCustomAttribute(Of Runtime.InteropServices.GuidAttribute)().Value

        CallComFunction("Register")
        Using key As RegistryKey = Registry.ClassesRoot.OpenSubKey(clsid)
            Assert.NotNull(key.OpenSubKey("Control"))
            Assert.Equal("131457", key.OpenSubKey("MiscStatus").GetValue(""))
            Assert.Equal("131457", key.OpenSubKey("MiscStatus\1").GetValue(""))
            Assert.Equal("{" & typeLib.ToUpper() & "}", key.OpenSubKey("TypeLib").GetValue(""))
            ' Only the major and minor parts of the assembly version are written, so "1.0" holds
            ' for any 1.0.x.x assembly.
            Assert.Equal("1.0", key.OpenSubKey("Version").GetValue(""))
        End Using

        ' Unregister deletes the four subkeys but leaves the CLSID key itself, so key opens again
        ' and is not checked for Nothing.
        CallComFunction("Unregister")
        Using key As RegistryKey = Registry.ClassesRoot.OpenSubKey(clsid)
            For Each name As String In {"Control", "MiscStatus", "TypeLib", "Version"}
                Assert.Null(key.OpenSubKey(name))
            Next
        End Using
        ' A second Unregister must not throw: each delete passes False for throwOnMissing, and a
        ' missing CLSID key returns early.
        CallComFunction("Unregister")
    End Sub

    <Fact>
    Public Sub ColoursCrossAsOleColoursAndClicksRaiseTheComEvents()
        Dim ctl As New InteropConvert()
        ' OLE_COLOR is 0x00BBGGRR, so &HFF is pure red and &HFF0000 pure blue; ToArgb compares
        ' only the channels, not how each Color was made.
        ctl.BackgroundColor = &HFF
        Assert.Equal(Color.Red.ToArgb(), ctl.BackColor.ToArgb())
        Assert.Equal(&HFF, ctl.BackgroundColor)
        ctl.ForegroundColor = &HFF0000
        Assert.Equal(Color.Blue.ToArgb(), ctl.ForeColor.ToArgb())

        Dim raised As New List(Of String)
        AddHandler ctl.Click, Sub() raised.Add("Click")
        AddHandler ctl.DblClick, Sub() raised.Add("DblClick")
        ' OnClick and OnDoubleClick are protected on Control, so they are called by reflection;
        ' the control has to re-raise them as its own Click and DblClick, in that order.
        For Each handler As String In {"OnClick", "OnDoubleClick"}
            GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ctl, New Object() {EventArgs.Empty})
        Next
        Assert.Equal({"Click", "DblClick"}, raised)
    End Sub

    ''' <summary>
    ''' Focus moves to a TextBox on a second form, outside the control's own form, as it moves to
    ''' another control of a COM host; returns the events that the control raised.
    ''' </summary>
    Private Shared Function LeaveControl(ByVal withChild As Boolean, ByVal cancel As Boolean, ByRef childKeptFocus As Boolean) As List(Of String)
        Dim raised As New List(Of String)
        ' A second form plays the rest of the COM host, so focus leaves the control's own form
        ' entirely and the control must raise the events itself.
        Using host As New Form(), other As New Form()
            Dim ctl As New InteropConvert()
            Dim child As New TextBox()
            Dim elsewhere As New TextBox()
            host.Controls.Add(ctl)
            If withChild Then ctl.Controls.Add(child)
            other.Controls.Add(elsewhere)
            host.Show()
            other.Show()
            Application.DoEvents()
            ' Handlers are added after the forms are shown and messages pumped, so only events
            ' from the focus moves below are recorded.
            AddHandler ctl.Enter, Sub() raised.Add("Enter")
            AddHandler ctl.Leave, Sub() raised.Add("Leave")
            AddHandler ctl.Validating, Sub(sender, e) 
                                           raised.Add("Validating")
                                           ' Cancel comes from the argument, so one helper serves
                                           ' both the passing and the cancelled validation cases.
                                           e.Cancel = cancel
                                       End Sub
            AddHandler ctl.Validated, Sub() raised.Add("Validated")

            host.Activate()
            ' Focusing the child puts focus inside the control, so the leave must come through the
            ' LostFocus handler wired onto the child.
            If withChild Then child.Focus() Else ctl.Focus()
            Application.DoEvents()
            other.Activate()
            elsewhere.Focus()
            Application.DoEvents()
            ' Read before the forms are disposed; True means cancelled validation sent focus back
            ' to the child.
            childKeptFocus = child.Focused
        End Using
        Return raised
    End Function

    <Fact>
    Public Sub LeavingTheControlRaisesLeaveAndValidation()
        Dim kept As Boolean
        ' In both cases Leave, Validating and Validated each come once and in that order, so
        ' leaving through a child does not raise them twice.
        Assert.Equal({"Enter", "Leave", "Validating", "Validated"}, LeaveControl(False, False, kept))
        Assert.Equal({"Leave", "Validating", "Validated"}, LeaveControl(True, False, kept))
        ' kept holds the result of the second call, the one with a child.
        Assert.False(kept)
    End Sub

    <Fact>
    Public Sub CancelledValidationGivesFocusBackToTheChild()
        Dim kept As Boolean
        ' Cancelling stops the run before Validated, and focus goes back to the child instead of
        ' staying on the other form's TextBox.
        Assert.Equal({"Leave", "Validating"}, LeaveControl(True, True, kept))
        Assert.True(kept)
    End Sub

End Class
