Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Namespace Internal

    ''' <summary>
    ''' The library's debug log, written to the trace listeners.
    ''' </summary>
    Friend Module ___BRDebug

        ''' <summary>
        ''' When True, method entries, exits and Append2 messages are logged; errors always are.
        ''' </summary>
        Friend DebugMode As Boolean

        Friend Sub EnterMethod(<CallerMemberName> Optional methodName As String = "")
            Append2(DebugMode, "Enter " & methodName)
        End Sub

        Friend Sub ExitMethod(<CallerMemberName> Optional methodName As String = "")
            Append2(DebugMode, "Exit " & methodName)
        End Sub

        Friend Sub Append2(mode As Boolean, message As String)
            If mode Then Trace.WriteLine(message, "GaldeLio.Smx5")
        End Sub

        Friend Sub AppendException2(ex As Exception, <CallerMemberName> Optional methodName As String = "")
            Trace.WriteLine($"{methodName}: {ex}", "GaldeLio.Smx5")
        End Sub

    End Module

    Partial Module modSmx5

        ''' <summary>
        ''' Releases a real COM object and clears the variable; anything else is only cleared.
        ''' </summary>
        Friend Sub FinalReleaseComObject(ByRef obj As Object, name As String)
            If obj IsNot Nothing AndAlso Marshal.IsComObject(obj) Then
                Marshal.FinalReleaseComObject(obj)
                Append2(DebugMode, "Released " & name)
            End If
            obj = Nothing
        End Sub

    End Module

End Namespace
