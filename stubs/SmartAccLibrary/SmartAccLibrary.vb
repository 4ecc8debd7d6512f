' Stand-in for SmartAccLibrary: the password key and its TripleDES encryption, the error list,
' the embedded DB's dataset file, the server connection and the SQL client. SQLite stands in for
' SQL Server: SmartCommand rewrites the few T-SQL forms that the library's SQL uses.
Imports Mono.Data.Sqlite
Imports RemObjects.DataAbstract.Server
Imports RemObjects.SDK

Namespace SmartAccLibrary

    ''' <summary>The stand-in's own TripleDES key and IV for passwords.</summary>
    Public NotInheritable Class SmartAccSecureKey
        Public Shared Function SmartTripleDesKey() As Byte()
            Return Encoding.ASCII.GetBytes("SmartIMS stand-in key 24")
        End Function

        Public Shared Function SmartTripleDesIV() As Byte()
            Return Encoding.ASCII.GetBytes("standin8")
        End Function
    End Class

End Namespace

Namespace SmartAccLibrary.SmartAcc.Security

    Public Class SmartAccSecurity
        Private ReadOnly FKey As Byte()
        Private ReadOnly FIV As Byte()

        Public Sub New(aKey As Byte(), aIV As Byte())
            FKey = aKey
            FIV = aIV
        End Sub

        ''' <summary>TripleDES of the UTF-8 text, as lower-case hex.</summary>
        Public Function Encrypt(aText As String) As String
            Dim data As Byte() = Encoding.UTF8.GetBytes(aText)
            Using tdes = System.Security.Cryptography.TripleDES.Create(), encryptor = tdes.CreateEncryptor(FKey, FIV)
                Return BitConverter.ToString(encryptor.TransformFinalBlock(data, 0, data.Length)).Replace("-", "").ToLower()
            End Using
        End Function
    End Class

End Namespace

Namespace SmartAccLibrary.SmartAcc

    Public Class SmartAccErrMsgList
        Inherits List(Of String)

        Public ReadOnly Property Text As String
            Get
                Return String.Join(Environment.NewLine, Me)
            End Get
        End Property
    End Class

    Public Class SmartClientEmbeddedDB
        Private Shared FInstance As New SmartClientEmbeddedDB

        Public Shared Function Instance() As SmartClientEmbeddedDB
            Return FInstance
        End Function

        ''' <summary>The dataset file (XML, written with its schema) that holds the local tables.</summary>
        Public Property DatasetFile As String
    End Class

    ''' <summary>The connection to the server: its login service, and the user info of the last login.</summary>
    Public Class SmartConnectionLib
        Public Shared ReadOnly Property Instance As SmartConnectionLib

        Public Shared Sub ResetInstance(aURL As String, aServiceName As String)
            _Instance = New SmartConnectionLib With {
                .SmartLoginService = New MultiDbLoginServiceV5_Proxy(New BinaryMessage(), New HttpClientChannel(aURL), aServiceName)}
        End Sub

        Public Property SmartLoginService As IMultiDbLoginServiceV5
        Public Property SmartUserInfo As UserInfo
    End Class

    Public Class SmartSQLClient
        Friend Shared ConnectionString As String

        Public Shared Sub ReInitInstance(aConnectionString As String)
            ConnectionString = aConnectionString
        End Sub
    End Class

    ''' <summary>Runs its SQL on SmartSQLClient's database; parameters are written @Name#s.</summary>
    Public Class SmartCommand
        Private ReadOnly FParameters As New Dictionary(Of String, Object)

        Public Property SQL As String

        Public Sub New(aSQL As String)
            SQL = aSQL
        End Sub

        Public Sub SetParameter(aName As String, aValue As Object)
            FParameters(aName) = aValue
        End Sub

        Public Function ExecuteDataTable(aErr As SmartAccErrMsgList) As DataTable
            Dim result As New DataTable
            Execute(aErr, Sub(command) result.Load(command.ExecuteReader()))
            Return result
        End Function

        Public Function ExecuteNonQueryCommand(aErr As SmartAccErrMsgList) As Integer
            Dim result As Integer
            Execute(aErr, Sub(command) result = command.ExecuteNonQuery())
            Return result
        End Function

        ''' <summary>Database errors are added to aErr.</summary>
        Private Sub Execute(aErr As SmartAccErrMsgList, aRun As Action(Of SqliteCommand))
            Dim text As String = ToSQLite(SQL)
            Try
                Using connection As New SqliteConnection(SmartSQLClient.ConnectionString), command = connection.CreateCommand()
                    connection.Open()
                    command.CommandText = text
                    For Each p In FParameters
                        If Regex.IsMatch(text, "@" & p.Key & "\b") Then command.Parameters.AddWithValue("@" & p.Key, p.Value)
                    Next
                    aRun(command)
                End Using
            Catch ex As SqliteException
                aErr.Add(ex.Message)
            End Try
        End Sub

        ''' <summary>Rewrites the T-SQL forms that the library uses into SQLite's.</summary>
        Private Shared Function ToSQLite(aSQL As String) As String
            Dim text As String = Regex.Replace(aSQL, "IF\s+not\s+exists\s*\([^\r\n]*sysobjects[^\r\n]*\)\s*BEGIN\s+CREATE\s+TABLE\s(.*)\bEND\s*$",
                                               "CREATE TABLE IF NOT EXISTS $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            text = Regex.Replace(text, "\[dbo\]\.", "", RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "\bN('(?:[^']|'')*')", "$1")
            text = Regex.Replace(text, "\bGetDate\(\)", "datetime('now', 'localtime')", RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "\s+CLUSTERED\b", "", RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "\s+ON\s+\[PRIMARY\]", "", RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "@(\w+)#\w+", "@$1")
            ' Top n becomes LIMIT n at the end of its own Select: the closing parenthesis of its
            ' subquery, or the end of the text. The last one is done first, so earlier places stay.
            Dim tops = Regex.Matches(text, "\bSelect\s+Top\s+(\d+)\s", RegexOptions.IgnoreCase)
            For i As Integer = tops.Count - 1 To 0 Step -1
                Dim m As Match = tops(i)
                Dim depth As Integer = 0
                Dim endAt As Integer = m.Index + m.Length
                While endAt < text.Length AndAlso Not (depth = 0 AndAlso text(endAt) = ")"c)
                    If text(endAt) = "("c Then depth += 1
                    If text(endAt) = ")"c Then depth -= 1
                    endAt += 1
                End While
                text = text.Substring(0, m.Index) & "Select " & text.Substring(m.Index + m.Length, endAt - m.Index - m.Length) &
                       " LIMIT " & m.Groups(1).Value & text.Substring(endAt)
            Next
            Return text
        End Function
    End Class

End Namespace
