Imports System.Data.SQLite

''' <summary>
''' MakeTemplate schema.sql out.sqlite: creates out.sqlite anew and runs the schema in it.
''' </summary>
Module MakeTemplate
    Sub Main(args As String())
        If IO.File.Exists(args(1)) Then IO.File.Delete(args(1))
        Using db As New SQLiteConnection("Data Source=""" & args(1) & """")
            db.Open()
            Using cmd As New SQLiteCommand(IO.File.ReadAllText(args(0)), db)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Module
