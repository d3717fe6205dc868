Imports System.Reflection

''' <summary>
''' Runs the forms under test on one thread with its own message loop, as the program does, and
''' reaches them from the test's thread.
''' </summary>
Module Ui
    Private ReadOnly host As Form = StartLoop()

    Private Function StartLoop() As Form
        Dim loopForm As Form = Nothing
        Dim ready As New ManualResetEventSlim()
        Dim loopThread As New Thread(Sub()
                                         loopForm = New Form()
                                         Dim handle = loopForm.Handle
                                         ready.Set()
                                         Application.Run()
                                     End Sub) With {.IsBackground = True}
        loopThread.SetApartmentState(ApartmentState.STA)
        loopThread.Start()
        ready.Wait()
        ' Closes the forms and ends the loop before the test domain unloads, so that no paint is cut off.
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub()
                                                             loopForm.Invoke(New Action(AddressOf Application.ExitThread))
                                                             loopThread.Join()
                                                         End Sub
        Return loopForm
    End Function

    Function OnUi(Of T)(read As Func(Of T)) As T
        Return DirectCast(host.Invoke(read), T)
    End Function

    Sub OnUi(action As Action)
        host.Invoke(action)
    End Sub

    Function NewForm() As GcodeStreamer
        Return OnUi(Function()
                        Dim form As New GcodeStreamer()
                        form.Show()
                        Return form
                    End Function)
    End Function

    ''' <summary>
    ''' Waits until the condition, read on the form's thread, holds.
    ''' </summary>
    Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Double = 5)
        Dim deadline = Date.Now.AddSeconds(seconds)
        Do Until OnUi(condition)
            If Date.Now > deadline Then Throw New TimeoutException("condition not met")
            Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>
    ''' Reads or calls a private member of the form where no control leads to it.
    ''' </summary>
    Function Member(form As GcodeStreamer, name As String, ParamArray args As Object()) As Object
        Const flags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim field = GetType(GcodeStreamer).GetField(name, flags)
        If field IsNot Nothing Then Return OnUi(Function() field.GetValue(form))
        Return OnUi(Function() GetType(GcodeStreamer).GetMethod(name, flags).Invoke(form, args))
    End Function

    ''' <summary>
    ''' Opens G-code text through the File menu and its dialog, filling in the file's path there.
    ''' </summary>
    Sub OpenFile(form As GcodeStreamer, text As String, Optional swap As Boolean = False)
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".nc")
        File.WriteAllText(path, text)
        Dim item = If(swap, form.menuOpenSwap, form.menuOpen)
        host.BeginInvoke(New Action(AddressOf item.PerformClick))
        Dim fileName = Function() Application.OpenForms.Cast(Of Form)().Last().Controls.OfType(Of ComboBox)().FirstOrDefault(Function(box) box.Focused)
        WaitFor(Function() fileName() IsNot Nothing)
        OnUi(Sub()
                 Dim box = fileName()
                 box.Text = path
                 box.FindForm().Controls.OfType(Of Button)().First(Function(button) button.Text = "Open").PerformClick()
             End Sub)
        WaitFor(Function() form.lbxGcode.Items.Count > 0)
    End Sub

    ''' <summary>
    ''' Presses and releases a control's mouse button, holding it for the given time.
    ''' </summary>
    Sub Click(control As Control, Optional holdMilliseconds As Integer = 0)
        Dim raise = Sub(name As String) OnUi(Sub() GetType(Control).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).
                                                  Invoke(control, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)}))
        raise("OnMouseDown")
        Thread.Sleep(holdMilliseconds)
        raise("OnMouseUp")
    End Sub
End Module
