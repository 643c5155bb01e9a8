Imports System.Reflection
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Test helpers: answering the program's message boxes, and calling its private handlers.</summary>
Friend Module Dialogs

    ''' <summary>Runs lAction while a timer closes every modal box that opens; returns how many it closed.</summary>
    Public Function Dismissing(ByVal lAction As Action) As Integer
        Dim lCount As Integer = 0
        Using lTimer As New Timer With {.Interval = 100}
            AddHandler lTimer.Tick, Sub()
                                        For Each lForm As Form In Application.OpenForms.Cast(Of Form).ToArray
                                            If lForm.Modal Then
                                                lForm.Close()
                                                lCount += 1
                                            End If
                                        Next
                                    End Sub
            lTimer.Start()
            lAction()
        End Using
        Return lCount
    End Function

    Public Function Invoke(ByVal lTarget As Object, ByVal lName As String, ParamArray lArgs As Object()) As Object
        Return lTarget.GetType.GetMethod(lName, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(lTarget, lArgs)
    End Function

    Public Sub SetField(ByVal lTarget As Object, ByVal lName As String, ByVal lValue As Object)
        lTarget.GetType.GetField(lName, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).SetValue(lTarget, lValue)
    End Sub

    ''' <summary>
    ''' Removes the form's tray icon. Left to its finalizer, it would close its window after the
    ''' display connection is gone and end the test run with an error.
    ''' </summary>
    Public Sub RemoveTrayIcon(ByVal lForm As frmInvoiceMail)
        lForm.NotifyIcon.Dispose()
    End Sub

    Public ReadOnly Property Here As String = Windows.Forms.Application.StartupPath

End Module
