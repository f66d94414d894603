' Stand-in for the maker's eZeeCommonLib, which no registry serves: only the members that
' src/Syncer/clsIRD_Nepal.vb calls. clsDataOperation runs the given T-SQL on the PostgreSQL
' stand-in through Npgsql (see stubs/postgres), with the connection string "Hotel" of the host
' program's config.
Imports System.Configuration
Imports System.IO
Imports System.Text.RegularExpressions
Imports Npgsql

Namespace eZeeCommonLib
    Public Class clsDataOperation
        Private ReadOnly mlstParameters As New List(Of NpgsqlParameter)

        Public Property ErrorMessage As String = ""
        Public Property ErrorNumber As Integer

        Public Sub AddParameter(ByVal strName As String, ByVal enType As SqlDbType, ByVal intSize As Integer, ByVal objValue As Object)
            ' The flag columns are INT: a bit goes as 0 or 1 (CInt(True) would be -1).
            If enType = SqlDbType.Bit Then objValue = Convert.ToInt32(objValue)
            mlstParameters.Add(New NpgsqlParameter(strName, objValue) With {.Size = intSize})
        End Sub

        Public Sub ClearParameters()
            mlstParameters.Clear()
        End Sub

        Public Function ExecQuery(ByVal strQuery As String, ByVal strTableName As String) As DataSet
            Dim dsList As New DataSet
            Execute(strQuery, Sub(cmd) Call New NpgsqlDataAdapter(cmd).Fill(dsList, strTableName))
            Return dsList
        End Function

        Public Function ExecNonQuery(ByVal strQuery As String) As Integer
            Dim intRows As Integer
            Execute(strQuery, Sub(cmd) intRows = cmd.ExecuteNonQuery())
            Return intRows
        End Function

        ' PostgreSQL cannot parse CONVERT(VARCHAR(4), x): the type goes as text to the convert
        ' functions of stubs/postgres/tsql.sql.
        Private Sub Execute(ByVal strQuery As String, ByVal run As Action(Of NpgsqlCommand))
            ErrorMessage = ""
            ErrorNumber = 0
            Try
                Dim strSql As String = Regex.Replace(strQuery, "CONVERT\((\w+\(\d+\)),", "CONVERT('$1',", RegexOptions.IgnoreCase)
                Using cn As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("Hotel").ConnectionString)
                    cn.Open()
                    Using cmd As New NpgsqlCommand(strSql, cn)
                        For Each p As NpgsqlParameter In mlstParameters
                            cmd.Parameters.Add(p.Clone())
                        Next
                        run(cmd)
                    End Using
                End Using
            Catch ex As Exception
                ErrorMessage = ex.Message
                ErrorNumber = ex.HResult
            End Try
        End Sub
    End Class

    Public Class DataOperationException
        Inherits Exception

        Public ReadOnly Property ErrorNumber As Integer

        Public Sub New(ByVal intNumber As Integer, ByVal strMessage As String)
            MyBase.New(strMessage)
            ErrorNumber = intNumber
        End Sub
    End Class

    Public Class eZeeDataType
        Public Const INT_SIZE As Integer = 4
        Public Const BIT_SIZE As Integer = 1
        ' Dates also go as text ('MM/dd/yyyy', yyyyMMdd): the size must hold them whole.
        Public Const DATETIME_SIZE As Integer = 23
        Public Const DESC_SIZE As Integer = 255
    End Class

    Public Class eZeeDate
        ''' <summary>
        ''' The yyyyMMdd form that CONVERT(CHAR(8), date, 112) gives.
        ''' </summary>
        Public Shared Function convertDate(ByVal dtDate As Date) As String
            Return dtDate.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The day of dtDate at the time of day of dtTime.
        ''' </summary>
        Public Shared Function ReplaceTime(ByVal dtDate As Date, ByVal dtTime As Date) As Date
            Return dtDate.Date.Add(dtTime.TimeOfDay)
        End Function
    End Class

    ''' <summary>
    ''' Log folder beside the program; Logger and DisplayError write there.
    ''' </summary>
    Friend Module LogFolder
        Friend Sub Append(ByVal strFileName As String, ByVal strLine As String, Optional ByVal blnAppend As Boolean = True)
            Dim strFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log")
            Directory.CreateDirectory(strFolder)
            Using sw As New StreamWriter(Path.Combine(strFolder, strFileName & ".txt"), blnAppend)
                sw.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & strLine)
            End Using
        End Sub
    End Module

    Public Class DisplayError
        Public Shared Sub Log(ByVal strMethod As String, ByVal strModule As String, ByVal ex As Exception)
            LogFolder.Append("Error_Log", strModule & "." & strMethod & ": " & ex.Message)
        End Sub

        ''' <summary>
        ''' There is no window in this back end: the error goes to the console's error stream.
        ''' </summary>
        Public Shared Sub Show(ByVal strMethod As String, ByVal strModule As String, ByVal ex As Exception)
            Console.Error.WriteLine(strModule & "." & strMethod & ": " & ex.Message)
        End Sub
    End Class

    Public Class Logger
        Public Enum menIO
            [In]
            Out
        End Enum

        Public Shared Sub WriteLog(ByVal strName As String, ByVal strText As String, ByVal strFileName As String, ByVal blnAppend As Boolean, ByVal enIO As menIO)
            LogFolder.Append(strFileName, enIO.ToString() & " " & strName & ": " & strText, blnAppend)
        End Sub
    End Class
End Namespace
