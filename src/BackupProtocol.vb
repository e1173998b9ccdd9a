' Writes the application's messages to its own Windows event log and defines an exception with a
' fixed German message. The constructor must have registered the event source before the shared
' AddLog method can write, and Delete undoes that registration.
Imports System.Diagnostics
Imports System.Resources


Public Class PreventOldBackupException
    Inherits Exception

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The fixed German text is returned however the exception was built, so callers cannot supply
    ''' their own message.
    ''' </summary>
    Public Overrides ReadOnly Property Message() As String
        Get
            Return "Das von Ihnen gewählte Sicherungsmedium enthält eine Datensicherung, die neuer ist. Die Aktion wird abgebrochen." & vbNewLine & vbNewLine & "Grund: Möglicherweise haben Sie eine ältere Konfiguration von Backup Service Home wiederhergestellt, die nun nicht mehr zu dem Sicherungsmedium passt. Importieren Sie die neue Konfiguration, um dieses Problem zu lösen."
        End Get
    End Property
End Class
Public Class BackupProtocol
    Dim _Protocol As EventLog
    Dim fs As System.IO.FileStream
    Private Shared _ProtocolSource As String = "BackupServiceHome"

    ''' <summary>
    ''' Registers the source and log only when missing; when full, the log overwrites entries once
    ''' it reaches 2048 KB. Any failure is ignored, so construction never throws.
    ''' </summary>
    Sub New()
        Try
            If Not EventLog.SourceExists(_ProtocolSource) Then
                EventLog.CreateEventSource(_ProtocolSource, "Backup Service Home")
                Dim lg As New EventLog("Backup Service Home")
                lg.ModifyOverflowPolicy(OverflowAction.OverwriteAsNeeded, 7)
                lg.MaximumKilobytes = 2048
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Removes the log before its source; errors are ignored.
    ''' </summary>
    Public Sub Delete()
        Try
            EventLog.Delete("Backup Service Home")
            EventLog.DeleteEventSource(_ProtocolSource)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' This is shared, so no instance is needed, but it relies on the source the constructor
    ''' registered. Write failures are ignored, so logging never throws to callers.
    ''' </summary>
    Public Shared Sub AddLog(ByVal Text As String, ByVal Type As EventLogEntryType, eventID As Integer)
        Try
            EventLog.WriteEntry(_ProtocolSource, Text, Type, eventID)
        Catch ex As Exception

        End Try
    End Sub


End Class
