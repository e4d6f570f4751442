' Stand-in for RootsMagic, the genealogy program whose database RMSanity checks, which can't be had
' here. It writes a small .rmgc database: the tables of RootsMagic.sql, then the rows it is given.
Public Module RootsMagic

  Sub Main(args() As String)
    Create(args(0))
  End Sub

  ''' <summary>
  ''' Each row is a table name followed by the values of its columns, in order.
  ''' </summary>
  Public Sub Create(fileName As String, ParamArray rows As Object()())
    Using cn As New SQLiteConnection("Data Source=" & fileName), cmd As New SQLiteCommand(cn)
      cn.Open()
      cmd.CommandText = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "RootsMagic.sql"))
      cmd.ExecuteNonQuery()
      For Each row In rows
        cmd.Parameters.Clear()
        For i = 1 To row.Length - 1
          cmd.Parameters.AddWithValue("@p" & i, row(i))
        Next
        cmd.CommandText = "INSERT INTO " & row(0) & " VALUES (" & String.Join(",", cmd.Parameters.Cast(Of SQLiteParameter).Select(Function(p) p.ParameterName)) & ");"
        cmd.ExecuteNonQuery()
      Next
    End Using
  End Sub

  ''' <summary>
  ''' Stands for RootsMagic's own RMNOCASE collation, which its text columns are declared with: two
  ''' strings that differ only by letter case compare as equal.
  ''' </summary>
  <SQLiteFunction(Name:="RMNOCASE", FuncType:=FunctionType.Collation)>
  Class NoCaseCollation
    Inherits SQLiteFunction

    Public Overrides Function Compare(param1 As String, param2 As String) As Integer
      Return String.Compare(param1, param2, True)
    End Function
  End Class

End Module
