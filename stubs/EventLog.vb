' Stand-in for the Windows event log (System.Diagnostics.EventLog), which this OS does not have.
' Each log is a text file "<log>.log" in one folder, and the registrations of sources to logs are
' lines "source=log" in "sources.txt" there. The folder is LORDETRA_EVENTLOG_DIR when that is set,
' else "lordetra-eventlog" in the temporary folder. Only the members that the project calls are here.
Imports System.IO

Namespace System.Diagnostics

    Public Class EventLog
        Implements IDisposable
        Private ReadOnly strLog As String
        Private ReadOnly strSource As String

        Public Sub New(ByVal logName As String, ByVal machineName As String, ByVal source As String)
            strLog = logName
            strSource = source
        End Sub

        Private Shared ReadOnly Property Folder As String
            Get
                Dim strDir As String = Environment.GetEnvironmentVariable("LORDETRA_EVENTLOG_DIR")
                If String.IsNullOrEmpty(strDir) Then strDir = Path.Combine(Path.GetTempPath(), "lordetra-eventlog")
                Directory.CreateDirectory(strDir)
                Return strDir
            End Get
        End Property

        Private Shared Function LogFile(ByVal logName As String) As String
            Return Path.Combine(Folder, logName & ".log")
        End Function

        Private Shared Function Sources() As Dictionary(Of String, String)
            Dim dict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim strFile As String = Path.Combine(Folder, "sources.txt")
            If File.Exists(strFile) Then
                For Each strLine As String In File.ReadAllLines(strFile)
                    Dim intPos As Integer = strLine.IndexOf("="c)
                    If intPos > 0 Then dict(strLine.Substring(0, intPos)) = strLine.Substring(intPos + 1)
                Next
            End If
            Return dict
        End Function

        Private Shared Sub SaveSources(ByVal dict As Dictionary(Of String, String))
            File.WriteAllLines(Path.Combine(Folder, "sources.txt"), dict.Select(Function(p) p.Key & "=" & p.Value))
        End Sub

        ''' <summary>A log exists once its file is there or a source is registered to it.</summary>
        Public Shared Function Exists(ByVal logName As String) As Boolean
            Return File.Exists(LogFile(logName)) OrElse Sources().ContainsValue(logName)
        End Function

        Public Shared Function SourceExists(ByVal source As String) As Boolean
            Return Sources().ContainsKey(source)
        End Function

        Public Shared Sub DeleteEventSource(ByVal source As String)
            Dim dict As Dictionary(Of String, String) = Sources()
            dict.Remove(source)
            SaveSources(dict)
        End Sub

        Public Shared Sub CreateEventSource(ByVal source As String, ByVal logName As String, ByVal machineName As String)
            Dim dict As Dictionary(Of String, String) = Sources()
            If dict.ContainsKey(source) Then Throw New ArgumentException("Source " & source & " already exists.")
            dict(source) = logName
            SaveSources(dict)
            If Not File.Exists(LogFile(logName)) Then File.WriteAllText(LogFile(logName), "")
        End Sub

        ''' <summary>Appends one entry: a header line with the time and source, the message, and a blank line.</summary>
        Public Sub WriteEntry(ByVal message As String)
            File.AppendAllText(LogFile(strLog), "[" & DateTime.Now.ToString("s") & "] " & strSource & Environment.NewLine & message & Environment.NewLine & Environment.NewLine)
        End Sub

        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
