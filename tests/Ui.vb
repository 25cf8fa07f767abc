Imports System.Reflection

''' <summary>
''' Drives the program's windows as a user would: each step waits for a window that matches and acts on it,
''' from a timer that keeps ticking inside the program's modal dialogs.
''' </summary>
Friend Class Ui

    Private ReadOnly Steps As New Queue(Of KeyValuePair(Of Func(Of Form, Boolean), Action(Of Form)))
    Private WithEvents Clock As New Timer With {.Interval = 200}
    Public ReadOnly Messages As New List(Of String)
    Private LastStep As DateTime = DateTime.Now
    ''' <summary>Set when a window never came: the program is then closed so that the test can fail.</summary>
    Public TimedOut As Boolean

    Private Shared ReadOnly Work As New Concurrent.BlockingCollection(Of Action)

    ''' <summary>Runs Body on the one thread that all the tests' windows live on, as Windows Forms wants.</summary>
    Public Shared Sub OnUiThread(ByVal Body As Action)
        SyncLock Work
            If Worker Is Nothing Then
                Worker = New Threading.Thread(Sub()
                                                  For Each Item As Action In Work.GetConsumingEnumerable()
                                                      Item()
                                                  Next
                                              End Sub)
                Worker.IsBackground = True
                Worker.SetApartmentState(Threading.ApartmentState.STA)
                Worker.Start()
            End If
        End SyncLock
        Dim Failure As Exception = Nothing
        Using Done As New Threading.ManualResetEventSlim()
            Work.Add(Sub()
                         Try
                             Body()
                         Catch ex As Exception
                             Failure = ex
                         Finally
                             Done.Set()
                         End Try
                     End Sub)
            Done.Wait()
        End Using
        If Failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(Failure).Throw()
    End Sub

    Private Shared Worker As Threading.Thread

    Private Sub New()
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
                LastStep = DateTime.Now
                ' Posted, so that this tick ends first: Mono's timer does not tick again while a Tick handler runs.
                Dim Act As Action(Of Form) = Steps.Dequeue().Value
                Window.BeginInvoke(Sub() Act(Window))
                Exit For
            End If
        Next
        If Steps.Count > 0 AndAlso (DateTime.Now - LastStep).TotalSeconds > 60 AndAlso Not TimedOut Then
            TimedOut = True
            Application.Exit()
        End If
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

    ''' <summary>
    ''' Runs the program's main window on the UI thread until the steps that Setup gives close it; the first
    ''' run is the program's own start (Sub Main), later ones open the main window again as Main does.
    ''' </summary>
    Public Shared Function Drive(ByVal Setup As Action(Of Ui)) As Ui
        Dim Driver As Ui = Nothing
        OnUiThread(Sub()
                       Driver = New Ui()
                       Try
                           Setup(Driver)
                           If ClsDB_OFFLINE Is Nothing Then
                               ModInterfacing.Main()
                           Else
                               Application.Run(New FrmLoadDefaultPara)
                           End If
                       Finally
                           Driver.Clock.Dispose()
                       End Try
                   End Sub)
        Assert.False(Driver.TimedOut, "A window that the test waited for did not come; messages: " & String.Join(" | ", Driver.Messages))
        Return Driver
    End Function

    ''' <summary>Runs Body on the shown main window, then exits; a failure in Body fails the test.</summary>
    Public Shared Sub WithMainWindow(ByVal Body As Action(Of FrmLoadDefaultPara))
        Dim Failure As Exception = Nothing
        Drive(Sub(Driver) Driver.OnWindow(Of FrmLoadDefaultPara)(Sub(f)
                                                                    Try
                                                                        Body(f)
                                                                    Catch ex As Exception
                                                                        Failure = ex
                                                                    End Try
                                                                    f.BtnExit.PerformClick()
                                                                End Sub))
        If Failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(Failure).Throw()
    End Sub

    ''' <summary>Calls one of the main window's private methods.</summary>
    Public Shared Function CallPrivate(ByVal Main As FrmLoadDefaultPara, ByVal Name As String, ParamArray Args As Object()) As Object
        Dim Method As MethodInfo = GetType(FrmLoadDefaultPara).GetMethods(BindingFlags.NonPublic Or BindingFlags.Instance).First(Function(m) m.Name = Name AndAlso m.GetParameters().Length = Args.Length)
        Return Method.Invoke(Main, Args)
    End Function

    ''' <summary>The message panel when the program's window met Condition, just before the step clicked Exit.</summary>
    Public FinalPanel As List(Of String)

    Public Sub ExitWhen(ByVal Condition As Func(Of FrmLoadDefaultPara, Boolean))
        OnWindow(Function(w) TypeOf w Is FrmLoadDefaultPara AndAlso Condition(CType(w, FrmLoadDefaultPara)),
                 Sub(w)
                     FinalPanel = Panel(CType(w, FrmLoadDefaultPara))
                     CType(w, FrmLoadDefaultPara).BtnExit.PerformClick()
                 End Sub)
    End Sub

    ''' <summary>Upload Test, then the folder in Mono's folder dialog.</summary>
    Public Sub ChooseTestFolder(ByVal Folder As String)
        OnWindow(Of FrmLoadDefaultPara)(Sub(f)
                                           f.fbdUploadTest.SelectedPath = Folder
                                           f.BtnTestUpload.PerformClick()
                                       End Sub)
        OnWindow(Function(w) w.Text = "Browse For Folder", Sub(w) Click(w, "OK"))
    End Sub

    ''' <summary>The Upload Consumable tab's button, then the path typed into Mono's file dialog and Open.</summary>
    Public Sub ChooseConsumableFile(ByVal FilePath As String)
        OnWindow(Of FrmLoadDefaultPara)(Sub(f)
                                           f.tcUploadValues.SelectedTab = f.tbpUploadCons
                                           f.BtnConsUpload.PerformClick()
                                       End Sub)
        OnWindow(Function(w) w.Text.Contains("Select File to Upload Consumable"), Sub(w)
                                                                                    AllControls(w).OfType(Of ComboBox).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = FilePath
                                                                                    Click(w, "Open")
                                                                                End Sub)
    End Sub

    ''' <summary>The message panel's lines, oldest first, without their numbers.</summary>
    Public Shared Function Panel(ByVal Main As FrmLoadDefaultPara) As List(Of String)
        Return Main.LvwErrorList.Items.Cast(Of ListViewItem).Reverse().Select(Function(i) i.SubItems(1).Text).ToList()
    End Function

End Class
