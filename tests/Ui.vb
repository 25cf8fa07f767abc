Imports System.Reflection

''' <summary>
''' Drives the program's windows as a user would: each step waits for a window that matches and acts on it,
''' from a timer that keeps ticking inside the program's modal dialogs.
''' </summary>
Friend Class Ui
    Implements IDisposable

    Private ReadOnly Steps As New Queue(Of KeyValuePair(Of Func(Of Form, Boolean), Action(Of Form)))
    Private WithEvents Clock As New Timer With {.Interval = 200}
    Public ReadOnly Messages As New List(Of String)

    Public Sub New()
        Clock.Start()
    End Sub

    Public Sub OnWindow(ByVal Match As Func(Of Form, Boolean), ByVal Act As Action(Of Form))
        Steps.Enqueue(New KeyValuePair(Of Func(Of Form, Boolean), Action(Of Form))(Match, Act))
    End Sub

    Public Sub OnWindow(Of T As Form)(ByVal Act As Action(Of T))
        OnWindow(Function(f) TypeOf f Is T, Sub(f) Act(CType(f, T)))
    End Sub

    ''' <summary>Answers the next message box whose text holds Part with the button Answer.</summary>
    Public Sub OnMessage(ByVal Part As String, ByVal Answer As String)
        OnWindow(Function(f) MessageText(f).Contains(Part), Sub(f) Click(f, Answer))
    End Sub

    Private Sub Clock_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Clock.Tick
        For Each Window As Form In Application.OpenForms.Cast(Of Form).ToList()
            If MessageText(Window) <> "" AndAlso Not Messages.Contains(MessageText(Window)) Then Messages.Add(MessageText(Window))
            If Steps.Count > 0 AndAlso Window.Visible AndAlso Steps.Peek().Key(Window) Then
                Steps.Dequeue().Value.Invoke(Window)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>The text of a message box (Mono draws it itself), else "".</summary>
    Public Shared Function MessageText(ByVal Window As Form) As String
        Dim Field As FieldInfo = Window.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return If(Field Is Nothing, "", CStr(Field.GetValue(Window)))
    End Function

    Public Shared Sub Click(ByVal Window As Control, ByVal Caption As String)
        Dim Target As Button = AllControls(Window).OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = Caption)
        Target.PerformClick()
    End Sub

    Public Shared Function AllControls(ByVal Parent As Control) As IEnumerable(Of Control)
        Return Parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Clock.Dispose()
    End Sub
End Class
