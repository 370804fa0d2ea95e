Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs test bodies on one thread that owns every form they open, answers the dialogs those
''' bodies open modally, and reaches the program's private members.
''' </summary>
Friend Module UiThread
    Private ReadOnly work As New BlockingCollection(Of Action)()
    Private ReadOnly worker As Thread = StartWorker()

    Private Function StartWorker() As Thread
        Dim started As New Thread(Sub()
                                      SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                                      For Each item In work.GetConsumingEnumerable()
                                          item()
                                      Next
                                  End Sub) With {.IsBackground = True}
        started.SetApartmentState(ApartmentState.STA)
        started.Start()
        Return started
    End Function

    Public Sub Run(body As Action)
        Dim failure As Exception = Nothing
        Using finished As New ManualResetEventSlim()
            work.Add(Sub()
                         Try
                             body()
                         Catch ex As Exception
                             failure = ex
                         Finally
                             finished.Set()
                         End Try
                     End Sub)
            If Not finished.Wait(TimeSpan.FromMinutes(1)) Then Throw New TimeoutException("the form thread is stuck")
        End Using
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub

    ''' <summary>Pumps messages until the condition holds, failing after ten seconds.</summary>
    Public Sub PumpUntil(condition As Func(Of Boolean))
        Dim clock = Stopwatch.StartNew()
        Do Until condition()
            If clock.ElapsedMilliseconds > 10000 Then Throw New TimeoutException("condition not reached")
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' The next time a shown form passes the test, the answer runs on it. The returned flag is set
    ''' once it has been answered.
    ''' </summary>
    Public Function WhenShown(test As Func(Of Form, Boolean), answer As Action(Of Form)) As StrongBox(Of Boolean)
        Dim answered As New StrongBox(Of Boolean)(False)
        Dim poll As New Windows.Forms.Timer() With {.Interval = 50}
        AddHandler poll.Tick, Sub()
                                  Dim shown = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(form) form.Visible AndAlso test(form))
                                  If shown Is Nothing Then Return
                                  poll.Stop()
                                  poll.Dispose()
                                  answer(shown)
                                  answered.Value = True
                              End Sub
        poll.Start()
        Return answered
    End Function

    ''' <summary>Answers a dialog by clicking its button that returns the given result.</summary>
    Public Sub Click(dialog As Form, result As DialogResult)
        AllControls(dialog).OfType(Of Button)().First(Function(button) button.DialogResult = result).PerformClick()
    End Sub

    ''' <summary>Answers Mono's file dialog by typing the names into its file name box and opening.</summary>
    Public Function AnswerFileDialog(ParamArray paths As String()) As StrongBox(Of Boolean)
        Return WhenShown(Function(form) form.GetType().Name = "DialogForm",
                         Sub(form)
                             AllControls(form).OfType(Of ComboBox)().First(Function(box) box.DropDownStyle = ComboBoxStyle.DropDown).Text =
                                 If(paths.Length = 1, paths(0), String.Join(" ", paths.Select(Function(path) """" & path & """")))
                             CType(form.AcceptButton, Button).PerformClick()
                         End Sub)
    End Function

    Public Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(child) {child}.Concat(AllControls(child)))
    End Function

    ''' <summary>Reads a private field or a Friend property, such as a designer control.</summary>
    Public Function Member(target As Object, name As String) As Object
        Dim flags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        Dim found = target.GetType().GetProperty(name, flags)
        If found IsNot Nothing Then Return found.GetValue(target)
        Return target.GetType().GetField(name, flags).GetValue(target)
    End Function

    Public Sub SetMember(target As Object, name As String, value As Object)
        target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(target, value)
    End Sub

    ''' <summary>Calls a private method; a Type as target calls a shared one.</summary>
    Public Function CallPrivate(target As Object, name As String, ParamArray arguments As Object()) As Object
        Dim type = If(TypeOf target Is Type, CType(target, Type), target.GetType())
        Dim method = type.GetMethod(name, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public)
        Try
            Return method.Invoke(If(TypeOf target Is Type, Nothing, target), arguments)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function
End Module
