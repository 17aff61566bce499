Imports System.Data.OleDb
Imports System.Security.Cryptography

Namespace bc

    ''' <summary>
    ''' Database access for one page: one connection, left closed between calls, and the lookups
    ''' and licence checks the pages use.
    ''' </summary>
    Public Class DataCls

        ' An unregistered copy allows this many users.
        Public Const UserLimit As Integer = 10

        ' Public half of the registration key; a registration code is its holder's RSA signature
        ' (SHA-256, base64) of the machine code.
        Private Const RegKey As String = "<RSAKeyValue><Modulus>mFtPno6xqdx10s9wPSUphadVwBPDWxyox/Lsxpvx8IWBJAoMUWhsUNVZwnbYfgKiqWHUctIczgsf9AwLKJCL4lduGCsoFnQ18ekGXyJWgASM5ig9sn2rARzVWuklVXwcLKgNlGqbzjOUawK9A7imbn+vgzo87W30Aa0dZVMJutjtkJOrD0qIoMzU8qSJxlCCLu06mKjQmPvh1ixLg18HP+EwZvBJyM66KVu1LUn2AHCou66f7KhSFER7LMI8+ur7ZkbbCK9SXjNrBpGObs3dp1A++05qDxDg2ICIGk240snZIx9hIhFwmanzSuE/QE6tJyYmhSgA+FJp6ZBv9wtj7Q==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

        Private _conn As OleDbConnection

        ''' <summary>The same connection on every access; whoever opens it closes it.</summary>
        Public ReadOnly Property Conn() As OleDbConnection
            Get
                If _conn Is Nothing Then
                    _conn = New OleDbConnection(ConfigurationManager.ConnectionStrings("oa").ConnectionString)
                End If
                Return _conn
            End Get
        End Property

        ''' <summary>The rows of sql, or Nothing on error.</summary>
        Public Function SelectToDT(ByVal sql As String) As DataTable
            Try
                Dim dt As New DataTable
                Dim da As New OleDbDataAdapter(sql, Conn)
                da.Fill(dt)
                Return dt
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>True when sql ran without error.</summary>
        Public Function ExecuteNonQuery(ByVal sql As String) As Boolean
            Return ExecuteParams(sql) >= 0
        End Function

        ''' <summary>The number of rows sql affected, or -1 on error.</summary>
        Public Function Execute(ByVal sql As String) As Integer
            Return ExecuteParams(sql)
        End Function

        ''' <summary>The first value sql returns; Nothing when there is no row or on error.</summary>
        Public Function ScalarToObj(ByVal sql As String) As Object
            Return ScalarParams(sql)
        End Function

        Public Function getNameById(ByVal id As String) As String
            Return LookUp("select [name] from users where ID = ?", id)
        End Function

        Public Function getIdByName(ByVal name As String) As String
            Return LookUp("select ID from users where [name] = ?", name)
        End Function

        Public Function getTelById(ByVal id As String) As String
            Return LookUp("select mobilePhone from users where ID = ?", id)
        End Function

        Public Function getMailById(ByVal id As String) As String
            Return LookUp("select Mail from users where ID = ?", id)
        End Function

        ' The value as text; "" when there is no row or on error.
        Private Function LookUp(ByVal sql As String, ByVal key As String) As String
            Dim o As Object = ScalarParams(sql, key)
            If o Is Nothing OrElse IsDBNull(o) Then Return ""
            Return CStr(o)
        End Function

        ''' <summary>Reloads ClientSide.users and ClientSide.units (both Nothing on a read error).</summary>
        Public Sub RefreshUsers()
            Dim u As DataTable = SelectToDT("select * from users order by unitid,sortNum")
            Dim n As DataTable = SelectToDT("select * from units order by sortNum")
            If u Is Nothing Or n Is Nothing Then u = Nothing : n = Nothing
            ClientSide._users = u
            ClientSide._units = n
        End Sub

        ''' <summary>
        ''' True when an unregistered copy has more users than it allows, or would have with one
        ''' more (adding).
        ''' </summary>
        Public Function IsOutOfLimit(ByVal adding As Boolean) As Boolean
            If ClientSide.Vars("reged") Is Nothing OrElse Not CBool(ClientSide.Vars("reged")) Then
                Dim n As Object = ScalarParams("select count(*) from users")
                If n Is Nothing OrElse IsDBNull(n) Then Return adding
                Return CInt(n) + IIf(adding, 1, 0) > UserLimit
            End If
            Return False
        End Function

        ''' <summary>A code for this installation: machine name and application folder, hashed.</summary>
        Public Function makeMachineCode() As String
            Dim raw As String = Environment.MachineName.ToUpperInvariant() & "|" & HttpRuntime.AppDomainAppPath.TrimEnd("\"c, "/"c).ToLowerInvariant()
            Dim hash() As Byte
            Using md5 As MD5 = MD5.Create()
                hash = md5.ComputeHash(Encoding.UTF8.GetBytes(raw))
            End Using
            Dim hex As String = BitConverter.ToString(hash, 0, 10).Replace("-", "")
            Return hex.Substring(0, 4) & "-" & hex.Substring(4, 4) & "-" & hex.Substring(8, 4) & "-" & hex.Substring(12, 4) & "-" & hex.Substring(16, 4)
        End Function

        ''' <summary>True when regcode is a valid signature of this machine's code by the registration key.</summary>
        Public Function ValidateRegcode(ByVal regcode As String) As Boolean
            If String.IsNullOrEmpty(regcode) Then Return False
            Try
                Dim sig() As Byte = Convert.FromBase64String(regcode.Trim())
                Using rsa As New RSACryptoServiceProvider()
                    rsa.FromXmlString(RegKey)
                    Return rsa.VerifyData(Encoding.UTF8.GetBytes(makeMachineCode()), "SHA256", sig)
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Function

        ' Commands with positional (?) parameters.
        Private Function NewCommand(ByVal sql As String, ByVal args() As Object) As OleDbCommand
            Dim cmd As New OleDbCommand(sql, Conn)
            For Each a As Object In args
                cmd.Parameters.Add("?", If(TypeOf a Is Integer, OleDbType.Integer, OleDbType.Char)).Value = a
            Next
            Return cmd
        End Function

        Friend Function ExecuteParams(ByVal sql As String, ByVal ParamArray args() As Object) As Integer
            Try
                Dim cmd As OleDbCommand = NewCommand(sql, args)
                Conn.Open()
                Try
                    Return cmd.ExecuteNonQuery()
                Finally
                    Conn.Close()
                End Try
            Catch ex As Exception
                Return -1
            End Try
        End Function

        Friend Function ScalarParams(ByVal sql As String, ByVal ParamArray args() As Object) As Object
            Try
                Dim cmd As OleDbCommand = NewCommand(sql, args)
                Conn.Open()
                Try
                    Return cmd.ExecuteScalar()
                Finally
                    Conn.Close()
                End Try
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
