' Runs a fixed series of consistency checks against a SQLite database file the user picks, writing
' each result to a log file the user also picks. Main opens a single connection and command, then
' runs six queries in order; each loads into a DataTable, logs its row count and rows, and stops
' the run at the first check that returns any rows. The two SQLiteFunction classes provide a
' collation and a scalar function to SQLite queries, and the first check calls the scalar one.
' Report timestamps, flushes and echoes every log line, and waits for Enter when closed.
Imports System.Data
Imports System.Data.SQLite
Imports System.IO

Module Module1

  Sub Main()
    Dim DatabaseName As String = ""

    Dim dbcn As New SQLiteConnection
    ' The command is bound to this connection once and reused for every check; only CommandText
    ' changes between queries.
    Dim dbcmd As New SQLiteCommand(dbcn)
    Dim dlgSelectRMDB As New OpenFileDialog
    dlgSelectRMDB.CheckFileExists = True
    dlgSelectRMDB.Title = "RootsMagic Database"
    dlgSelectRMDB.Filter = "RootsMagic database files (*.rmgc)|*.rmgc|All files (*.*)|*.*"
    ' Cancelling either dialog ends Main without creating a log or touching the database.
    If dlgSelectRMDB.ShowDialog = DialogResult.OK Then
      dbcn.ConnectionString = "Data Source=" & dlgSelectRMDB.FileName
      DatabaseName = dlgSelectRMDB.FileName

      ' The same dialog is reused to pick the log target, so CheckFileExists is turned off to
      ' allow a name that does not exist yet.
      dlgSelectRMDB.CheckFileExists = False
      dlgSelectRMDB.FileName = "RMSanity.log"
      dlgSelectRMDB.Title = "Sanity Test Logfile"
      dlgSelectRMDB.Filter = "Log files (*.log)|*.log|All files (*.*)|*.*"
      If dlgSelectRMDB.ShowDialog = DialogResult.OK Then
        ' The constructor already writes "Open logfile." before this line is logged.
        Dim logfile As New Report(dlgSelectRMDB.FileName)
        logfile.WriteLine("Selected database - " & DatabaseName)

        logfile.WriteLine("Finding broken media links...")
        Dim LINKS As New DataTable()
        ' Path and file name are concatenated, so "C:\pics\" plus "a.jpg" is checked as
        ' "C:\pics\a.jpg". The inner query is filtered on e=0, which keeps only the names whose
        ' file was not found.
        dbcmd.CommandText = "SELECT m, MediaFileExists(m) AS e FROM (SELECT mediapath || mediafile AS m FROM MultimediaTable) WHERE e=0;"
        ' The connection is opened only around each load; DataTable.Load reads the whole result
        ' before Close runs.
        dbcn.Open()
        LINKS.Load(dbcmd.ExecuteReader)
        dbcn.Close()
        logfile.WriteLine(String.Format("Broken media links count = {0}.", LINKS.Rows.Count))
        For Each dr As DataRow In LINKS.Rows
          logfile.WriteLine(dr("m").ToString)
        Next
        logfile.WriteLine("Find broken media links step complete.")

        ' Every check ends with this same test. Any rows stop the run here, so later checks only
        ' run once all earlier ones return nothing.
        If LINKS.Rows.Count <> 0 Then
          logfile.WriteLine("Early exit pending.")
          logfile.Close()
          Return
        End If

        LINKS = Nothing

        logfile.WriteLine("Finding non-privatized SSNs...")
        Dim SSNS As New DataTable()
        ' Rows whose IsPrivate is NULL are also excluded, because NOT applied to a NULL comparison
        ' is not true. Each hit is logged as "I" followed by its OwnerID.
        dbcmd.CommandText = "SELECT et.OwnerID FROM EventTable AS et JOIN FactTypeTable AS ft ON et.EventType=ft.FactTypeID WHERE ft.Name='Soc Sec No' AND NOT et.IsPrivate=1;"
        dbcn.Open()
        SSNS.Load(dbcmd.ExecuteReader)
        dbcn.Close()
        logfile.WriteLine(String.Format("Non-privatized SSN count = {0}.", SSNS.Rows.Count))
        For Each dr As DataRow In SSNS.Rows
          logfile.WriteLine("I" & dr("OwnerID").ToString)
        Next
        logfile.WriteLine("Find non-privatized SSNs step completed.")

        If SSNS.Rows.Count <> 0 Then
          logfile.WriteLine("Early exit pending.")
          logfile.Close()
          Return
        End If

        SSNS = Nothing

        logfile.WriteLine("Finding orphaned place details...")
        Dim DETAILS As New DataTable()
        ' This is a self-join on PlaceTable. It returns type 2 rows whose MasterID matches no
        ' PlaceID. Only the first three columns of each row are logged.
        dbcmd.CommandText = "SELECT pd.*, p.Name FROM PlaceTable AS pd LEFT OUTER JOIN PlaceTable AS p ON pd.MasterID=p.PlaceID WHERE pd.PlaceType=2 AND p.PlaceID ISNULL;"
        dbcn.Open()
        DETAILS.Load(dbcmd.ExecuteReader)
        dbcn.Close()
        logfile.WriteLine(String.Format("Orphaned place details count = {0}.", DETAILS.Rows.Count))
        For Each dr As DataRow In DETAILS.Rows
          logfile.WriteLine(dr.ItemArray(0).ToString & vbTab & dr.ItemArray(1).ToString & vbTab & dr.ItemArray(2).ToString)
        Next
        logfile.WriteLine("Find orphaned place details step completed.")

        If DETAILS.Rows.Count <> 0 Then
          logfile.WriteLine("Early exit pending.")
          logfile.Close()
          Return
        End If

        DETAILS = Nothing

        logfile.WriteLine("Finding unused place details...")
        Dim UNUSEDDETAILS As New DataTable()
        ' This returns type 2 places that no event row references through SiteID.
        dbcmd.CommandText = "SELECT p.PlaceID, p.Name FROM PlaceTable AS p LEFT OUTER JOIN EventTable AS e ON p.PlaceID=e.SiteID WHERE p.PlaceType=2 AND e.EventID ISNULL;"
        dbcn.Open()
        UNUSEDDETAILS.Load(dbcmd.ExecuteReader)
        dbcn.Close()
        logfile.WriteLine(String.Format("Unused place details count = {0}.", UNUSEDDETAILS.Rows.Count))
        For Each dr As DataRow In UNUSEDDETAILS.Rows
          logfile.WriteLine(dr("PlaceID").ToString & vbTab & dr("Name").ToString)
        Next
        logfile.WriteLine("Find unused place details step completed.")

        If UNUSEDDETAILS.Rows.Count <> 0 Then
          logfile.WriteLine("Early exit pending.")
          logfile.Close()
          Return
        End If

        UNUSEDDETAILS = Nothing

        logfile.WriteLine("Finding unused places...")
        Dim PLACES As New DataTable()
        ' count(e.EventID) ignores the NULLs from unmatched outer-join rows. A type 0 place with
        ' three events gets c=3, and one with none gets c=0 and is reported.
        dbcmd.CommandText = "SELECT PlaceID, Name FROM (SELECT p.PlaceID, p.Name, count(e.EventID) AS c FROM PlaceTable AS p LEFT OUTER JOIN EventTable AS e ON p.PlaceID=e.PlaceID WHERE p.PlaceType=0 GROUP BY p.PlaceID) AS d WHERE d.c=0;"
        dbcn.Open()
        PLACES.Load(dbcmd.ExecuteReader)
        dbcn.Close()
        logfile.WriteLine(String.Format("Unused places count = {0}.", PLACES.Rows.Count))
        For Each dr As DataRow In PLACES.Rows
          logfile.WriteLine(dr("PlaceID").ToString & vbTab & dr("Name").ToString)
        Next
        logfile.WriteLine("Find unused places step completed.")

        If PLACES.Rows.Count <> 0 Then
          logfile.WriteLine("Early exit pending.")
          logfile.Close()
          Return
        End If

        PLACES = Nothing

        logfile.WriteLine("Finding unused media items...")
        Dim MEDIA As New DataTable()
        ' This returns media rows that have no matching row in MediaLinkTable.
        dbcmd.CommandText = "SELECT MediaPath || MediaFile AS media FROM MultimediaTable AS mm LEFT OUTER JOIN MediaLinkTable AS ml ON mm.MediaID = ml.MediaID WHERE ml.MediaID ISNULL;"
        dbcn.Open()
        MEDIA.Load(dbcmd.ExecuteReader)
        dbcn.Close()
        logfile.WriteLine(String.Format("Unused media items count = {0}.", MEDIA.Rows.Count))
        For Each dr As DataRow In MEDIA.Rows
          logfile.WriteLine(dr("media").ToString)
        Next
        logfile.WriteLine("Find unused media items step completed.")

        If MEDIA.Rows.Count <> 0 Then
          logfile.WriteLine("Early exit pending.")
          logfile.Close()
          Return
        End If

        MEDIA = Nothing

        logfile.WriteLine("Finding duplicated media items...")
        Dim DUPLICATES As New DataTable()
        ' Rows sharing both MediaPath and MediaFile collapse into one group. Two such rows give
        ' c=2 and are logged as count, path and file.
        dbcmd.CommandText = "SELECT * FROM (SELECT count(MediaID) AS c, MediaPath, MediaFile FROM MultimediaTable GROUP BY MediaPath, MediaFile) WHERE c > 1;"
        dbcn.Open()
        DUPLICATES.Load(dbcmd.ExecuteReader)
        dbcn.Close()
        logfile.WriteLine(String.Format("Duplicated media items count = {0}.", DUPLICATES.Rows.Count))
        For Each dr As DataRow In DUPLICATES.Rows
          logfile.WriteLine(dr.ItemArray(0).ToString & vbTab & dr.ItemArray(1).ToString & vbTab & dr.ItemArray(2).ToString)
        Next
        logfile.WriteLine("Find duplicated media items step completed.")

        If DUPLICATES.Rows.Count <> 0 Then
          logfile.WriteLine("Early exit pending.")
          logfile.Close()
          Return
        End If

        DUPLICATES = Nothing
        
        ' This line is reached only when all six checks returned zero rows.
        logfile.WriteLine("RM4 maintenance completed.")

        logfile.Close()

      End If
    End If


  End Sub

  ''' <summary>
  ''' Registers a collation named RMNOCASE that orders strings with a case-insensitive
  ''' String.Compare.
  ''' </summary>
  <SQLiteFunction(Name:="RMNOCASE", FuncType:=FunctionType.Collation)> _
  Class NoCaseCollation
    Inherits SQLiteFunction

    Public Overrides Function Compare(param1 As String, param2 As String) As Integer
      Return String.Compare(param1, param2, True)
    End Function
  End Class

  <SQLiteFunction(Name:="MediaFileExists", FuncType:=FunctionType.Scalar)> _
  Class MediaFileExists
    Inherits SQLiteFunction

    ''' <summary>
    ''' The first argument is converted to a path string. The returned Boolean is what the
    ''' broken-link query compares with 0.
    ''' </summary>
    Public Overrides Function Invoke(args() As Object) As Object
      Return My.Computer.FileSystem.FileExists(CType(args(0), String))
    End Function

  End Class

  ''' <summary>
  ''' Log writer that opens the file through StreamWriter's path constructor.
  ''' </summary>
  Public Class Report
    Inherits StreamWriter

    Private bWriteConsole As Boolean = True
    Private bPause As Boolean = True

    Public Sub New(ByVal strLogfile As String)
      MyBase.New(strLogfile)
      WriteLine("Open logfile.")
    End Sub

    ''' <summary>
    ''' Each line is prefixed with the current time and a tab. It is flushed immediately, so the log
    ''' is complete up to any point where the program stops.
    ''' </summary>
    Public Overrides Sub WriteLine(ByVal Message As String)
      MyBase.WriteLine(Now & vbTab & Message)
      Me.Flush()
      If bWriteConsole Then Console.WriteLine(Now & vbTab & Message)
    End Sub

    Public Overrides Sub Close()
      ' The closing message must be written before the base stream closes.
      If bWriteConsole Then WriteLine("Close logfile.")
      MyBase.Close()
      ' Both flags default to True and Main never changes them, so every Close waits for Enter on
      ' the console.
      If bPause Then Console.ReadLine()
    End Sub

    ''' <summary>
    ''' This property is untyped and only toggles console echo for later WriteLine calls.
    ''' </summary>
    Public Property WriteConsole
      Get
        WriteConsole = bWriteConsole
      End Get
      Set(ByVal value)
        bWriteConsole = value
      End Set
    End Property

    ''' <summary>
    ''' This property controls whether Close blocks on Console.ReadLine.
    ''' </summary>
    Public Property Pause
      Get
        Pause = bPause
      End Get
      Set(ByVal value)
        bPause = value
      End Set
    End Property

  End Class

End Module
