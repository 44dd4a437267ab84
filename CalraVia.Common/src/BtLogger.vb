' Writes timestamped, tab-separated entries to a daily log file named after the software,
' appending one entry per call. A constructor or the LogPath setter picks the folder and creates
' it. StartLog switches logging on and writes a session-start line carrying the name and version,
' the Append methods write only while logging is on, and StopLog writes a closing line before
' switching it off. Each append opens, writes, flushes and closes the file itself, so no file
' handle is kept between calls. Failures in setup and writing are caught and dropped rather than
' passed to the caller.
Imports System.IO

Public Class BtLogger
    Private mvarLogPath As String

    ''' <summary>
    ''' Starts False, and only StartLog sets it True; every Append method writes nothing while it is
    ''' False.
    ''' </summary>
    Private mvarActive As Boolean = False
    Private mvarSwName As String
    Private mvarSwVer As Integer
    Private mvarSwRel As Integer
    Private mvarSwBuild As Integer
    ''' <summary>
    ''' Reused by each Append call for a single write, and set back to Nothing afterwards whether or
    ''' not the write succeeded.
    ''' </summary>
    Private mvarlogWriter As StreamWriter
    Public Property SwName() As String
        Get
            SwName = mvarSwName
        End Get
        Set(ByVal Value As String)
            mvarSwName = Value
        End Set
    End Property
    Public Property SwVer() As Integer
        Get
            SwVer = mvarSwVer
        End Get
        Set(ByVal Value As Integer)
            mvarSwVer = Value
        End Set
    End Property
    Public Property SwRel() As Integer
        Get
            SwRel = mvarSwRel
        End Get
        Set(ByVal Value As Integer)
            mvarSwRel = Value
        End Set
    End Property
    Public Property SwBuild() As Integer
        Get
            SwBuild = mvarSwBuild
        End Get
        Set(ByVal Value As Integer)
            mvarSwBuild = Value
        End Set
    End Property
    Public Property LogPath() As String
        Get
            LogPath = mvarLogPath
        End Get
        Set(ByVal Value As String)
            ' If the folder cannot be created, the exception is swallowed and the previous path is
            ' kept.
            Try
                If My.Computer.FileSystem.DirectoryExists(Value) = False Then
                    My.Computer.FileSystem.CreateDirectory(Value)
                End If
                mvarLogPath = Value
            Catch ex As Exception

            End Try
        End Set
    End Property
    Public Sub New()
        ' Defaults to a CalraVia folder under the user's Personal folder, or to an empty path if
        ' that folder cannot be found. Any failure while creating the folder leaves mvarLogPath
        ' unset, and logging stays off until StartLog.
        Try
            Dim wLogPath As String
            ' The following expression is True if the Personal folder does not exist
            If Environment.GetFolderPath(Environment.SpecialFolder.Personal) = "" Then
                wLogPath = ""
            Else
                wLogPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\CalraVia"
            End If
            mvarSwName = "Unspecified"
            mvarSwVer = 0
            mvarSwRel = 0
            mvarSwBuild = 0
            If My.Computer.FileSystem.DirectoryExists(wLogPath) = False Then
                My.Computer.FileSystem.CreateDirectory(wLogPath)
            End If
            mvarLogPath = wLogPath
        Catch ex As Exception
            mvarActive = False
        End Try
    End Sub
    Public Sub New(ByVal SwName As String, ByVal SwVer As Integer, ByVal SwRel As Integer, ByVal SwBuild As Integer, ByVal LogPath As String)
        ' The name and version fields are assigned before the folder work, so they are kept even
        ' when the given folder cannot be created.
        Try
            mvarSwName = SwName
            mvarSwVer = SwVer
            mvarSwRel = SwRel
            mvarSwBuild = SwBuild

            If My.Computer.FileSystem.DirectoryExists(LogPath) = False Then
                My.Computer.FileSystem.CreateDirectory(LogPath)
            End If
            mvarLogPath = LogPath

        Catch ex As Exception
            ' Falls back to the same Personal\CalraVia folder that the parameterless constructor
            ' uses; if that also fails, mvarLogPath stays unset.
            Dim wLogPath As String
            Try
                ' Fall back to a folder under the Personal folder
                wLogPath = Environment.GetFolderPath _
                    (Environment.SpecialFolder.Personal) & "\CalraVia"
                ' If wLogPath does not exist, try to create it
                If My.Computer.FileSystem.DirectoryExists(wLogPath) = False Then
                    My.Computer.FileSystem.CreateDirectory(wLogPath)
                End If
                mvarLogPath = wLogPath
            Catch ex2 As Exception
                mvarActive = False
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Builds the name and version text for session lines; for example, name Tool with 1, 2 and 3
    ''' gives Tool 1.2.3.
    ''' </summary>
    Private Function SwToString() As String
        Return mvarSwName & " " & mvarSwVer.ToString & "." & mvarSwRel.ToString & "." & mvarSwBuild.ToString
    End Function
    Public Sub StartLog()
        If mvarActive = False Then
            Try
                ' Set before writing because AppendSLL writes nothing while logging is off;
                ' calling StartLog again while already active writes no second start line.
                mvarActive = True
                AppendSLL("Start logging session", SwToString)
            Catch ex As Exception
                mvarActive = False
            End Try
        End If
    End Sub
    Public Sub StopLog()
        If mvarActive = True Then
            Try
                ' Written before the flag is cleared, since afterwards AppendSLL would drop the
                ' line.
                AppendSLL("Stop logging session", SwToString)
                mvarActive = False
            Catch ex As Exception
                mvarActive = False
            End Try
        End If
    End Sub
    Public Function IsLogging() As Boolean
        Return mvarActive
    End Function

    ''' <summary>
    ''' Writes one line made of {SLL}, the time of day with fractional seconds, the bracketed
    ''' software name, the bracketed routine and the info, separated by tabs. The file is
    ''' LogPath\Name_yyyyMMdd.log for today's date, opened for append in UTF-16, so each day starts
    ''' a new file and entries accumulate within a day. For example, with LogPath C:\Logs and name
    ''' Tool, the file name is Tool_ followed by the eight-digit date and .log.
    ''' </summary>
    Public Sub AppendSLL(ByVal Sw_routine As String, ByVal Info As String)
        Dim wOk As Boolean
        wOk = mvarActive

        If wOk = True Then
            Try
                mvarlogWriter = New StreamWriter(mvarLogPath & "\" & mvarSwName & "_" & Format(Now, "yyyyMMdd") & ".log", True, System.Text.Encoding.Unicode)
                mvarlogWriter.WriteLine("{SLL}" & ControlChars.Tab & Now.TimeOfDay.ToString & ControlChars.Tab & "[" & mvarSwName & "]" & ControlChars.Tab & "[" & Sw_routine & "]" & ControlChars.Tab & Info)
                mvarlogWriter.Flush()
                mvarlogWriter.Close()
                mvarlogWriter = Nothing
            Catch ex As Exception
                mvarlogWriter = Nothing
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Works like the two-argument form, but the bracketed name in the line comes from the SwName
    ''' argument; the file name still uses the stored software name, so the entry lands in the same
    ''' daily file.
    ''' </summary>
    Public Sub AppendSLL(ByVal SwName As String, ByVal Sw_routine As String, ByVal Info As String)
        Dim wOk As Boolean
        wOk = mvarActive

        If wOk = True Then
            Try
                mvarlogWriter = New StreamWriter(mvarLogPath & "\" & mvarSwName & "_" & Format(Now, "yyyyMMdd") & ".log", True, System.Text.Encoding.Unicode)
                mvarlogWriter.WriteLine("{SLL}" & ControlChars.Tab & Now.TimeOfDay.ToString & ControlChars.Tab & "[" & SwName & "]" & ControlChars.Tab & "[" & Sw_routine & "]" & ControlChars.Tab & Info)
                mvarlogWriter.Flush()
                mvarlogWriter.Close()
                mvarlogWriter = Nothing
            Catch ex As Exception
                mvarlogWriter = Nothing
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Writes a header line tagged {MLL} that carries ShortDesc, then Info as given (it may span
    ''' several lines), then a closing {MLL} line, so a reader can find where the block ends.
    ''' </summary>
    Public Sub AppendMLL(ByVal Sw_routine As String, ByVal ShortDesc As String, ByVal Info As String)
        Dim wOk As Boolean
        wOk = mvarActive

        If wOk = True Then
            Try
                mvarlogWriter = New StreamWriter(mvarLogPath & "\" & mvarSwName & "_" & Format(Now, "yyyyMMdd") & ".log", True, System.Text.Encoding.Unicode)
                mvarlogWriter.WriteLine("{MLL}" & ControlChars.Tab & Now.TimeOfDay.ToString & ControlChars.Tab & "[" & mvarSwName & "]" & ControlChars.Tab & "[" & Sw_routine & "]" & ControlChars.Tab & ShortDesc)
                mvarlogWriter.WriteLine(Info)
                mvarlogWriter.WriteLine("{MLL}")
                mvarlogWriter.Flush()
                mvarlogWriter.Close()
                mvarlogWriter = Nothing
            Catch ex As Exception
                mvarlogWriter = Nothing
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Uses the same block layout as the three-argument form, taking the header's bracketed name
    ''' from the SwName argument while the file name keeps the stored name.
    ''' </summary>
    Public Sub AppendMLL(ByVal SwName As String, ByVal Sw_routine As String, ByVal ShortDesc As String, ByVal Info As String)
        Dim wOk As Boolean
        wOk = mvarActive

        If wOk = True Then
            Try
                mvarlogWriter = New StreamWriter(mvarLogPath & "\" & mvarSwName & "_" & Format(Now, "yyyyMMdd") & ".log", True, System.Text.Encoding.Unicode)
                mvarlogWriter.WriteLine("{MLL}" & ControlChars.Tab & Now.TimeOfDay.ToString & ControlChars.Tab & "[" & SwName & "]" & ControlChars.Tab & "[" & Sw_routine & "]" & ControlChars.Tab & ShortDesc)
                mvarlogWriter.WriteLine(Info)
                mvarlogWriter.WriteLine("{MLL}")
                mvarlogWriter.Flush()
                mvarlogWriter.Close()
                mvarlogWriter = Nothing
            Catch ex As Exception
                mvarlogWriter = Nothing
            End Try
        End If
    End Sub
End Class
