' Runs every Sub whose name starts with "Test" in the test modules and ends with the line
' "N passed, N failed". A WinForms timer closes each message box as it appears and records its
' text in Shown, so modal boxes never hang a test, and hands the next step to the form it waits for.
Imports System.Reflection

Module Harness
    Public Shown As New List(Of String)
    Private steps As New Queue(Of KeyValuePair(Of String, Action(Of Form)))
    Private stepError As Exception
    Private WithEvents pump As New Timer With {.Interval = 100}

    Function Main() As Integer
        pump.Start()
        Dim passed = 0, failed = 0
        For Each t In GetType(Harness).Assembly.GetTypes()
            For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.Static)
                If Not m.Name.StartsWith("Test") Then Continue For
                Shown.Clear()
                Try
                    m.Invoke(Nothing, Nothing)
                    passed += 1
                    Console.WriteLine("PASS " & m.Name)
                Catch ex As TargetInvocationException
                    failed += 1
                    Console.WriteLine("FAIL " & m.Name & ": " & ex.InnerException.Message)
                End Try
            Next
        Next
        Console.WriteLine(passed & " passed, " & failed & " failed")
        Return If(failed = 0, 0, 1)
    End Function

    Sub Check(ByVal condition As Boolean, ByVal what As String)
        If Not condition Then Throw New Exception(what)
    End Sub

    Function Ctl(ByVal f As Form, ByVal name As String) As Control
        Return f.Controls.Find(name, True)(0)
    End Function

    Function ShownText() As String
        Return String.Join(" | ", Shown)
    End Function

    ''' <summary>Starts the program as its command line would, with a fresh Util state, and runs
    ''' each step on its form once that form is visible; fails if a step threw.</summary>
    Sub RunProgram(ByVal args As String(), ParamArray formSteps As KeyValuePair(Of String, Action(Of Form))())
        Util.fromInstall = False : Util.fromUninstall = False : Util.fromCommandLine = False
        Util.errorCode = 0
        cDataTransfer.SharedData = New cDataTransfer
        steps = New Queue(Of KeyValuePair(Of String, Action(Of Form)))(formSteps)
        stepError = Nothing
        Program.Main(args)
        If stepError IsNot Nothing Then Throw stepError
        Check(steps.Count = 0, "the program closed before form " & If(steps.Count > 0, steps.Peek().Key, ""))
    End Sub

    Function OnForm(ByVal name As String, ByVal action As Action(Of Form)) As KeyValuePair(Of String, Action(Of Form))
        Return New KeyValuePair(Of String, Action(Of Form))(name, action)
    End Function

    Private Sub pump_Tick(sender As Object, e As EventArgs) Handles pump.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f.GetType().Name = "MessageBoxForm" Then
                Dim texts = f.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Instance).
                    Where(Function(fi) fi.FieldType Is GetType(String)).Select(Function(fi) CStr(fi.GetValue(f)))
                Shown.Add(f.Text & ": " & String.Join(" ", texts))
                f.Close()
                Return
            End If
        Next
        If steps.Count = 0 Then
            ' After a failed step, a form that still opens is closed so that the run ends.
            If stepError IsNot Nothing Then Application.OpenForms.Cast(Of Form).Where(Function(w) w.Visible).ToList().ForEach(Sub(w) w.Close())
            Return
        End If
        ' Mono keeps some closed forms in OpenForms, so the visible one of that name is taken.
        Dim target As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(w) w.Name = steps.Peek().Key AndAlso w.Visible)
        If target Is Nothing OrElse Not target.Visible Then Return
        Dim act = steps.Dequeue().Value
        target.BeginInvoke(New Action(Sub()
                                          Try
                                              act(target)
                                          Catch ex As Exception
                                              stepError = ex
                                              target.Close()
                                          End Try
                                      End Sub))
    End Sub
End Module
