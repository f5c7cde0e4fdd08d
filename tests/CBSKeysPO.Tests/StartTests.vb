Imports System.ComponentModel
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Job 1: the program's window and how its buttons are joined.</summary>
Public Class StartTests
    <Fact>
    Public Sub WindowHoldsTheControlsAndJoinsTheButtons()
        ' The form is created but never shown, so its child controls can be searched directly
        ' without running a message loop.
        Using f As New CBSKeys_PO.ReconciliationForm
            ' Searching without children means that each named control must sit directly on the
            ' form, exactly once.
            For Each name As String In {"ServerTextBox", "PasswordTextBox", "param1", "param3", "btnCtrl", "btnComp"}
                Assert.Single(f.Controls.Find(name, False))
            Next
            Assert.Equal("btnCtrl_Click", ClickHandler(f.Controls("btnCtrl")))
            Assert.Equal("btnComp_Click", ClickHandler(f.Controls("btnComp")))
        End Using
    End Sub

    ' The method joined to a control's Click event.
    Private Function ClickHandler(ByVal c As Control) As String
        ' The Click event's key is kept in a private static field of Control, and its name differs
        ' between runtime builds, so a second name is tried.
        Dim key As FieldInfo = GetType(Control).GetField("ClickEvent", BindingFlags.NonPublic Or BindingFlags.Static)
        If key Is Nothing Then key = GetType(Control).GetField("EventClick", BindingFlags.NonPublic Or BindingFlags.Static)
        ' Component keeps its handlers in a protected EventHandlerList, and the key object above
        ' indexes the Click delegate.
        Dim events As EventHandlerList = CType(GetType(Component).GetProperty("Events", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(c), EventHandlerList)
        ' If several handlers were joined, Method gives the last one in the delegate's list.
        Return events(key.GetValue(Nothing)).Method.Name
    End Function
End Class
