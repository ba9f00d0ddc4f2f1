Imports System.IO
Imports TALMEBEX.ErrorLogController.Interface.Services

Namespace Global.TALMEBEX.ErrorLogController.Interface.Services

    ''' <summary>
    ''' Both overloads return the group ID the entry was written under. The first overload picks a
    ''' new ID, and the second reuses the ID it is given.
    ''' </summary>
    Public Interface IErrorLogService
        Function SaveErrorLog(ByVal ex As Exception, ByVal stackTrace As String) As Integer
        Function SaveErrorLog(ByVal groupId As Integer, ByVal ex As Exception, ByVal stackTrace As String) As Integer
    End Interface

End Namespace

Namespace Global.TALMEBEX.Infrastructure.Library

    ''' <summary>
    ''' Stores each error in ErrorLog.txt beside the program, one entry a group ID. A new group
    ''' takes the highest ID in the file plus one.
    ''' </summary>
    Public Class ErrorLogService
        Implements IErrorLogService

        ''' <summary>
        ''' This lock is shared by every instance, so two services in one process cannot interleave
        ''' writes or choose the same new group ID. Other processes are not covered by it.
        ''' </summary>
        Private Shared ReadOnly _lock As New Object

        Public Shared ReadOnly Property LogFile() As String
            Get
                Return Path.Combine(Application.StartupPath, "ErrorLog.txt")
            End Get
        End Property

        Public Function SaveErrorLog(ByVal ex As Exception, ByVal stackTrace As String) As Integer Implements IErrorLogService.SaveErrorLog
            SyncLock _lock
                Dim groupId As Integer = 1
                If File.Exists(LogFile) Then
                    For Each line As String In File.ReadAllLines(LogFile)
                        Dim id As Integer
                        ' A header such as "Group 7 " followed by the time parses as 7 and raises
                        ' groupId to 8. Message and stack lines are skipped because they do not
                        ' start with "Group ". A missing or empty file leaves the ID at 1.
                        If line.StartsWith("Group ") AndAlso Integer.TryParse(line.Substring(6).Split(" "c)(0), id) AndAlso id >= groupId Then
                            groupId = id + 1
                        End If
                    Next
                End If
                ' The nested call takes the same lock again, which Monitor allows on the same
                ' thread. As a result, finding the highest ID and appending the entry happen as
                ' one step.
                Return SaveErrorLog(groupId, ex, stackTrace)
            End SyncLock
        End Function

        Public Function SaveErrorLog(ByVal groupId As Integer, ByVal ex As Exception, ByVal stackTrace As String) As Integer Implements IErrorLogService.SaveErrorLog
            SyncLock _lock
                File.AppendAllText(LogFile, "Group " & groupId.ToString() & " " & DateTime.Now.ToString("s") & Environment.NewLine &
                                   ex.GetType().FullName & ": " & ex.Message & Environment.NewLine & stackTrace & Environment.NewLine)
            End SyncLock
            Return groupId
        End Function

    End Class

End Namespace
