Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' 以程式本身的方式啟動 MainForm：自有 UI 執行緒上 Application.Run，測試經 Invoke 操作控制項。
''' </summary>
Public Class App
    Implements IDisposable

    Public Form As MainForm
    Private ReadOnly th As Thread

    Sub New()
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Dim ready As New ManualResetEventSlim(False)
        th = New Thread(Sub()
                            Form = New MainForm()
                            AddHandler Form.Shown, Sub() ready.Set()
                            Application.Run(Form)
                        End Sub)
        th.SetApartmentState(ApartmentState.STA)
        th.IsBackground = True
        th.Start()
        Assert.True(ready.Wait(30000), "主視窗未開啟")
    End Sub

    Function UI(Of T)(f As Func(Of T)) As T
        Return CType(Form.Invoke(f), T)
    End Function

    Sub UI(a As Action)
        Form.Invoke(a)
    End Sub

    ''' <summary>
    ''' 在 UI 執行緒上反覆檢查條件，直到成立或逾時
    ''' </summary>
    Function Until(cond As Func(Of Boolean), Optional ms As Integer = 15000) As Boolean
        Dim sw = Stopwatch.StartNew()
        While sw.ElapsedMilliseconds < ms
            If UI(cond) Then Return True
            Thread.Sleep(50)
        End While
        Return False
    End Function

    ''' <summary>
    ''' MainForm 的私有欄位或屬性
    ''' </summary>
    Function Member(Of T)(name As String) As T
        Dim fi = GetType(MainForm).GetField(name, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public)
        If fi IsNot Nothing Then Return CType(fi.GetValue(Form), T)
        Return CType(GetType(MainForm).GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(Form), T)
    End Function

    ''' <summary>
    ''' 在 UI 執行緒上呼叫 MainForm 的私有方法；回傳 Task 者等它完成
    ''' </summary>
    Function [Call](name As String, ParamArray args() As Object) As Object
        Dim mi = GetType(MainForm).GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).
            First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length)
        Dim res = UI(Function() mi.Invoke(Form, args))
        Dim tsk = TryCast(res, Task)
        If tsk IsNot Nothing Then
            Assert.True(tsk.Wait(30000), $"{name} 逾時")
            Dim pi = tsk.GetType().GetProperty("Result")
            If pi IsNot Nothing Then Return pi.GetValue(tsk)
        End If
        Return res
    End Function

    Function Messages() As List(Of String)
        Return UI(Function() Form.lstR.Items.Cast(Of String).ToList())
    End Function

    Function HasMessage(text As String, Optional ms As Integer = 15000) As Boolean
        Return Until(Function() Form.lstR.Items.Cast(Of String).Any(Function(m) m.Contains(text)), ms)
    End Function

    Sub Dispose() Implements IDisposable.Dispose
        Try
            Form.Invoke(Sub() Form.Close())
        Catch
        End Try
        th.Join(10000)
    End Sub
End Class
