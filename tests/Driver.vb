Imports System.Reflection

' The program's windows, settings folder and shared fields belong to one process: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the program's windows from a timer on the test's thread: each window that opens is
''' handed once to the test's handler for its type, and each message box is answered and its text
''' recorded. A handler's failure, or the time running out, closes every window and fails the test.
''' </summary>
Public Class Driver
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>The button pressed in a message box with the given text; Yes or OK by default.</summary>
    Public Answer As Func(Of String, DialogResult) = Function(text) DialogResult.Yes
    ''' <summary>The folder chosen in a folder dialog.</summary>
    Public ChosenFolder As String
    Private ReadOnly _handlers As New Dictionary(Of Type, Action(Of Form))
    Private ReadOnly _seen As New HashSet(Of Form)
    Private _failure As Exception
    Private _deadline As Date

    Public Sub OnForm(Of T As Form)(ByVal handler As Action(Of T))
        _handlers(GetType(T)) = Sub(f) handler(CType(f, T))
    End Sub

    ''' <summary>Runs start, which returns when its windows have closed, with the timer going.</summary>
    Public Sub Run(ByVal start As Action, Optional ByVal seconds As Integer = 180)
        _deadline = Now.AddSeconds(seconds)
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick, AddressOf Tick
        Dim onError As Threading.ThreadExceptionEventHandler = Sub(s, e) Fail(e.Exception)
        AddHandler Application.ThreadException, onError
        timer.Start()
        Try
            start()
        Finally
            timer.Dispose()
            RemoveHandler Application.ThreadException, onError
            Application.DoEvents()
        End Try
        If _failure IsNot Nothing Then Throw New Exception("UI step failed: " & _failure.Message, _failure)
    End Sub

    ''' <summary>Keeps answering windows until the condition holds or the time runs out.</summary>
    Public Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 30) As Boolean
        Dim until As Date = Now.AddSeconds(seconds)
        Run(Sub()
                While Not condition() AndAlso Now < until
                    Application.DoEvents()
                    Threading.Thread.Sleep(50)
                End While
            End Sub, seconds + 10)
        Return condition()
    End Function

    ''' <summary>The message boxes shown so far, one line each.</summary>
    Public Function Shown() As String
        SyncLock Messages
            Return String.Join(vbLf, Messages)
        End SyncLock
    End Function

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
        If Now > _deadline Then Fail(New TimeoutException("windows still open: " & Shown()))
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Not f.Visible OrElse Not _seen.Add(f) Then Continue For
            Dim form As Form = f
            If form.GetType.Name = "MessageBoxForm" Then
                Dim text As String = CStr(form.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form))
                SyncLock Messages
                    Messages.Add(text.Replace(vbCr, "").Replace(vbLf, " "))
                End SyncLock
                Dim result As DialogResult = Answer(text)
                form.BeginInvoke(Sub() Press(form, result))
            ElseIf form.GetType.Name = "DialogForm" AndAlso TypeOf form.GetType.GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form) Is FolderBrowserDialog Then
                Dim dialog = CType(form.GetType.GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), FolderBrowserDialog)
                form.BeginInvoke(Sub()
                                     dialog.SelectedPath = ChosenFolder
                                     CType(GetType(FolderBrowserDialog).GetField("okButton", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog), Button).PerformClick()
                                 End Sub)
            ElseIf _handlers.ContainsKey(form.GetType) Then
                form.BeginInvoke(Sub()
                                     Try
                                         _handlers(form.GetType)(form)
                                     Catch ex As Exception
                                         Fail(ex)
                                     End Try
                                 End Sub)
            End If
        Next
    End Sub

    Private Shared Sub Press(ByVal box As Form, ByVal result As DialogResult)
        Dim buttons = CType(box.GetType.GetField("buttons", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box), Button())
        Dim pressed = buttons.Where(Function(b) b IsNot Nothing)
        Dim match = pressed.FirstOrDefault(Function(b) b.DialogResult = result OrElse b.Text.Replace("&", "") = result.ToString)
        If match Is Nothing AndAlso result = DialogResult.Yes Then match = pressed.FirstOrDefault(Function(b) b.DialogResult = DialogResult.OK)
        If match Is Nothing Then match = pressed.First()
        match.PerformClick()
    End Sub

    Private Sub Fail(ByVal ex As Exception)
        If _failure Is Nothing Then _failure = ex
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            Dim form As Form = f
            form.BeginInvoke(Sub() form.Close())
        Next
    End Sub
End Class
