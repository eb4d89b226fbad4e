''' <summary>
''' Stand-in for the SQL Server engine of the instance, in memory: logins (sa as sysadmin), the
''' sysadmin role, databases (master and those created), users mapped to the login of the same
''' name, their database roles, and tables of INT columns. It runs the statements that the setup
''' wizard sends, with SQL Server's result shapes and error numbers.
''' </summary>
Friend Class Engine

    Private Class LoginAccount
        Public Name As String
        Public Password As String
        Public Sysadmin As Boolean
    End Class

    Private Class Database
        Public Name As String
        Public Recovery As String = "FULL"
        Public ReadOnly Users As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Tables As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    End Class

    Private Class SqlError
        Inherits Exception
        Public ReadOnly Number As Integer, State As Byte, [Class] As Byte
        Sub New(iNumber As Integer, iState As Byte, iClass As Byte, sMessage As String, ParamArray args As Object())
            MyBase.New(String.Format(sMessage, args))
            Number = iNumber
            State = iState
            [Class] = iClass
        End Sub
    End Class

    Private Shared ReadOnly DatabaseRoles As String() = {"db_owner", "db_accessadmin", "db_securityadmin", "db_ddladmin", "db_backupoperator", "db_datareader", "db_datawriter", "db_denydatareader", "db_denydatawriter"}

    Private ReadOnly _logins As New Dictionary(Of String, LoginAccount)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _databases As New Dictionary(Of String, Database)(StringComparer.OrdinalIgnoreCase)

    Sub New(saPassword As String)
        _logins("sa") = New LoginAccount With {.Name = "sa", .Password = saPassword, .Sysadmin = True}
        _databases("master") = New Database With {.Name = "master"}
    End Sub

    ''' <summary>
    ''' LOGIN7: checks the login's name and password and opens its initial database (master when
    ''' none is asked for). Nothing is returned when the login fails.
    ''' </summary>
    Function Login(data As Byte(), r As Tokens) As Session
        Dim sUser As String = Field(data, 40, False)
        Dim sPassword As String = Field(data, 44, True)
        Dim sDatabase As String = Field(data, 68, False)
        If sDatabase = "" Then sDatabase = "master"
        SyncLock Me
            Try
                Dim l As LoginAccount = Nothing
                If Not _logins.TryGetValue(sUser, l) OrElse l.Password <> sPassword Then
                    Throw New SqlError(18456, 1, 14, "Login failed for user '{0}'.", sUser)
                End If
                Dim db As Database = Nothing
                ' A login with no user in the database is refused here, even for master. SQL
                ' Server lets every login into master through its guest user. USE master below is
                ' refused the same way.
                If Not _databases.TryGetValue(sDatabase, db) OrElse Not (l.Sysadmin OrElse db.Users.ContainsKey(l.Name)) Then
                    r.Error(4060, 1, 11, String.Format("Cannot open database ""{0}"" requested by the login. The login failed.", sDatabase))
                    Throw New SqlError(18456, 1, 14, "Login failed for user '{0}'.", sUser)
                End If
                r.Database(db.Name, "master")
                r.LoginAck()
                r.Done(0, -1)
                Return New Session With {.Login = l.Name, .InitialDatabase = db.Name, .Database = db.Name}
            Catch ex As SqlError
                r.Error(ex.Number, ex.State, ex.Class, ex.Message)
                r.Done(2, -1)
                Return Nothing
            End Try
        End SyncLock
    End Function

    ''' <summary>A LOGIN7 text field by its offset/length pair; the password is unscrambled.</summary>
    Private Shared Function Field(data As Byte(), iPos As Integer, bPassword As Boolean) As String
        Dim iOffset As Integer = BitConverter.ToUInt16(data, iPos)
        Dim b(BitConverter.ToUInt16(data, iPos + 2) * 2 - 1) As Byte
        Array.Copy(data, iOffset, b, 0, b.Length)
        If bPassword Then
            For i As Integer = 0 To b.Length - 1
                Dim x As Integer = b(i) Xor &HA5
                b(i) = CByte(((x << 4) And &HF0) Or (x >> 4))
            Next
        End If
        Return Encoding.Unicode.GetString(b)
    End Function

    ''' <summary>
    ''' Runs the statements of a batch, split at semicolons outside quotes, one DONE each. The
    ''' first error ends the batch.
    ''' </summary>
    Sub RunBatch(session As Session, sBatch As String, r As Tokens)
        ' SQL Server parses the whole batch before running any of it, so a syntax error anywhere
        ' means no statement runs. Here the statements ahead of it have already run, and two
        ' statements not parted by a semicolon are taken as one and fail with 102.
        Dim statements As List(Of String) = Regex.Matches(sBatch, "(?:'[^']*'|[^;'])+").Cast(Of Match).Select(Function(m) m.Value.Trim).Where(Function(s) s <> "").ToList()
        SyncLock Me
            For i As Integer = 0 To statements.Count - 1
                Try
                    r.Done(If(i < statements.Count - 1, 1, 0), Execute(session, statements(i), r))
                Catch ex As SqlError
                    r.Error(ex.Number, ex.State, ex.Class, ex.Message)
                    r.Done(2, -1)
                    Exit Sub
                End Try
            Next
            If statements.Count = 0 Then r.Done(0, -1)
        End SyncLock
    End Sub

    ''' <summary>Runs one statement; the result is its row count, or -1 where it has none.</summary>
    Private Function Execute(session As Session, sql As String, r As Tokens) As Long
        Dim login As LoginAccount = _logins(session.Login)
        Dim db As Database = _databases(session.Database)
        Dim m As Match = Nothing

        ' No statement here checks what the session's login may do. SQL Server refuses CREATE
        ' DATABASE, CREATE LOGIN, ALTER SERVER ROLE and the others to logins without the needed
        ' permission.
        If Parse(sql, "^CREATE\s+DATABASE\s+(\w+)$", m) Then
            If _databases.ContainsKey(m.Groups(1).Value) Then Throw New SqlError(1801, 3, 16, "Database '{0}' already exists. Choose a different database name.", m.Groups(1).Value)
            _databases(m.Groups(1).Value) = New Database With {.Name = m.Groups(1).Value}
            Return -1

        ElseIf Parse(sql, "^ALTER\s+DATABASE\s+(\w+)\s+SET\s+RECOVERY\s+(SIMPLE|FULL|BULK_LOGGED)$", m) Then
            If Not _databases.ContainsKey(m.Groups(1).Value) Then Throw New SqlError(5011, 5, 14, "User does not have permission to alter database '{0}', the database does not exist, or the database is not in a state that allows access checks.", m.Groups(1).Value)
            _databases(m.Groups(1).Value).Recovery = m.Groups(2).Value.ToUpper
            Return -1

        ElseIf Parse(sql, "^SELECT\s+COUNT\(\*\)\s+FROM\s+sys\.server_principals\s+WHERE\s+Name\s*=\s*'([^']*)'$", m) Then
            r.Columns({""})
            ' Of the server roles, only sysadmin is counted here. SQL Server's
            ' sys.server_principals also lists the other fixed server roles, such as public.
            r.Row({If(_logins.ContainsKey(m.Groups(1).Value) OrElse m.Groups(1).Value.Equals("sysadmin", StringComparison.OrdinalIgnoreCase), 1, 0)})
            Return 1

        ElseIf Parse(sql, "^CREATE\s+LOGIN\s+(\w+)\s+WITH\s+PASSWORD\s*=\s*'((?:[^']|'')*)'$", m) Then
            If _logins.ContainsKey(m.Groups(1).Value) Then Throw New SqlError(15025, 1, 16, "The server principal '{0}' already exists.", m.Groups(1).Value)
            ' No password policy is checked here. SQL Server checks one by default (CHECK_POLICY
            ' ON) and can reject a weak password.
            _logins(m.Groups(1).Value) = New LoginAccount With {.Name = m.Groups(1).Value, .Password = m.Groups(2).Value.Replace("''", "'")}
            Return -1

        ElseIf Parse(sql, "^ALTER\s+SERVER\s+ROLE\s+sysadmin\s+ADD\s+MEMBER\s+(\w+)$", m) Then
            If Not _logins.ContainsKey(m.Groups(1).Value) Then Throw New SqlError(15151, 1, 16, "Cannot add the principal '{0}', because it does not exist or you do not have permission.", m.Groups(1).Value)
            _logins(m.Groups(1).Value).Sysadmin = True
            Return -1

        ElseIf Parse(sql, "^USE\s+(\w+)$", m) Then
            Dim target As Database = Nothing
            If Not _databases.TryGetValue(m.Groups(1).Value, target) Then Throw New SqlError(911, 1, 16, "Database '{0}' does not exist. Make sure that the name is entered correctly.", m.Groups(1).Value)
            If Not (login.Sysadmin OrElse target.Users.ContainsKey(login.Name)) Then Throw New SqlError(916, 2, 14, "The server principal ""{0}"" is not able to access the database ""{1}"" under the current security context.", login.Name, target.Name)
            r.Database(target.Name, db.Name)
            session.Database = target.Name
            Return -1

        ElseIf Parse(sql, "^CREATE\s+USER\s+(\w+)$", m) Then
            If db.Users.ContainsKey(m.Groups(1).Value) Then Throw New SqlError(15023, 1, 16, "User, group, or role '{0}' already exists in the current database.", m.Groups(1).Value)
            If Not _logins.ContainsKey(m.Groups(1).Value) Then Throw New SqlError(15007, 1, 16, "'{0}' is not a valid login or you do not have permission.", m.Groups(1).Value)
            db.Users(m.Groups(1).Value) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Return -1

        ElseIf Parse(sql, "^EXEC(?:UTE)?\s+sp_addrolemember\s+'(\w+)'\s*,\s*'(\w+)'$", m) Then
            If Not DatabaseRoles.Contains(m.Groups(1).Value, StringComparer.OrdinalIgnoreCase) Then Throw New SqlError(15014, 1, 16, "The role '{0}' does not exist in the current database.", m.Groups(1).Value)
            If Not db.Users.ContainsKey(m.Groups(2).Value) Then Throw New SqlError(15410, 1, 11, "User or role '{0}' does not exist in this database.", m.Groups(2).Value)
            db.Users(m.Groups(2).Value).Add(m.Groups(1).Value)
            Return -1

        ElseIf Parse(sql, "^CREATE\s+TABLE\s+(\w+)\s*\((.*)\)$", m) Then
            If db.Tables.ContainsKey(m.Groups(1).Value) Then Throw New SqlError(2714, 6, 16, "There is already an object named '{0}' in the database.", m.Groups(1).Value)
            Dim columns As New List(Of String)
            For Each sColumn As String In m.Groups(2).Value.Split(","c)
                Dim c As Match = Regex.Match(sColumn.Trim, "^(\w+)\s+(\w+)$")
                If Not c.Success OrElse Not c.Groups(2).Value.Equals("INT", StringComparison.OrdinalIgnoreCase) Then Throw New SqlError(2715, 6, 16, "Column, parameter, or variable #{0}: Cannot find data type {1}.", columns.Count + 1, If(c.Success, c.Groups(2).Value, sColumn.Trim))
                columns.Add(c.Groups(1).Value)
            Next
            db.Tables(m.Groups(1).Value) = columns
            Return -1

        ElseIf Parse(sql, "^SELECT\s+IS_ROLEMEMBER\('(\w+)'\)$", m) Then
            ' As in SQL Server, a sysadmin is dbo in every database and so a member of each role.
            r.Columns({""})
            ' An unknown role gives 0 here, whereas SQL Server's IS_ROLEMEMBER returns NULL for
            ' it.
            r.Row({If(login.Sysadmin OrElse (db.Users.ContainsKey(login.Name) AndAlso db.Users(login.Name).Contains(m.Groups(1).Value)), 1, 0)})
            Return 1

        ElseIf Parse(sql, "^SELECT\s+\*\s+FROM\s+(\w+)$", m) Then
            If Not db.Tables.ContainsKey(m.Groups(1).Value) Then Throw New SqlError(208, 1, 16, "Invalid object name '{0}'.", m.Groups(1).Value)
            r.Columns(db.Tables(m.Groups(1).Value))
            Return 0
        End If

        Throw New SqlError(102, 1, 15, "Incorrect syntax near '{0}'.", sql.Split(" "c)(0))
    End Function

    Private Shared Function Parse(sql As String, sPattern As String, ByRef m As Match) As Boolean
        m = Regex.Match(sql, sPattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Return m.Success
    End Function

End Class

''' <summary>A logged-in connection: its login, the database it logged in to and the current one.</summary>
Friend Class Session
    Public Login As String
    Public InitialDatabase As String
    Public Database As String
End Class
