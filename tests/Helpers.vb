Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The main form as the program's own start makes it, a message pump for the worker thread's
''' events, and access to the form's private members that a test drives.
''' </summary>
Module Helpers
    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    Function StartMainForm() As Form1
        Dim app As New Global.SMSBxx2.My.MyApplication
        GetType(Global.SMSBxx2.My.MyApplication).GetMethod("OnCreateMainForm", Hidden).Invoke(app, Nothing)
        Dim form As Form1 = GetType(Global.SMSBxx2.My.MyApplication).GetProperty("MainForm", Hidden).GetValue(app)
        form.Show()
        Return form
    End Function

    ''' <summary>
    ''' Stops the form's link to the unit, waiting for its worker thread, and disposes the form.
    ''' Its controls are finalized now: left for the test domain's unload, they can outlast its
    ''' time limit.
    ''' </summary>
    Sub CloseMainForm(form As Form1)
        Dim butler As Global.SMSBxx2.SMSBxx2 = Member(form, "Butler")
        If butler IsNot Nothing Then butler.Close().Invoke()
        form.Dispose()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    Function PumpUntil(condition As Func(Of Boolean), Optional seconds As Integer = 10) As Boolean
        Dim sw = Stopwatch.StartNew()
        Do Until condition()
            If sw.Elapsed.TotalSeconds > seconds Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    Function Member(target As Object, name As String) As Object
        Dim field = target.GetType().GetField("_" & name, Hidden)
        If field Is Nothing Then field = target.GetType().GetField(name, Hidden)
        Return field.GetValue(target)
    End Function

    Function Invoke(target As Object, name As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(name, Hidden).Invoke(target, args)
    End Function
End Module
