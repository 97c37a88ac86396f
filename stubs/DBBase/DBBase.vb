' Stand-in for the maker's data-access library DBBase, which is not to be had: only the members
' MailSendOne uses, over SQLite. sysParams(0) is the connection string, sysParams(1) the user.
' FileServer and AliSmsSend stand in for the file server and the cloud SMS gateway.

Public Module AppDB
    ''' <summary>Runs SQL Server's SQL on SQLite; only "select top N ..." is rewritten, to "... limit N".</summary>
    Public Function getDataSet(ByVal sysParams As String(), ByVal sSql As String, ByVal trans As Object) As DataSet
        sSql = Regex.Replace(sSql, "^\s*select\s+top\s+(\d+)\s+(.*)$", "select $2 limit $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim ds As New DataSet
        Using conn As New SqliteConnection(sysParams(0)), cmd As New SqliteCommand(sSql, conn)
            conn.Open()
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                Dim dt As New DataTable
                dt.Load(reader)
                ds.Tables.Add(dt)
            End Using
        End Using
        Return ds
    End Function

    ''' <summary>An empty DataSet whose table has the name and columns of sTable.</summary>
    Public Function GetStruct(ByVal sysParams As String(), ByVal sTable As String, ByVal sWhere As String, ByVal trans As Object) As DataSet
        Dim ds As DataSet = getDataSet(sysParams, "select * from " & sTable & " where 1=0", trans)
        ds.Tables(0).TableName = sTable
        Return ds
    End Function

    ''' <summary>Inserts each table's new rows, values as parameters.</summary>
    Public Sub AddNew(ByVal sysParams As String(), ByVal ds As DataSet, ByVal trans As Object)
        Using conn As New SqliteConnection(sysParams(0))
            conn.Open()
            For Each dt As DataTable In ds.Tables
                Dim cols As String() = dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray()
                Dim sSql As String = "insert into " & dt.TableName & " (" & String.Join(",", cols) & ") values (" & String.Join(",", cols.Select(Function(c) "@" & c)) & ")"
                For Each row As DataRow In dt.Rows
                    If row.RowState <> DataRowState.Added Then Continue For
                    Using cmd As New SqliteCommand(sSql, conn)
                        For Each sCol As String In cols
                            cmd.Parameters.AddWithValue("@" & sCol, row(sCol))
                        Next
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                dt.AcceptChanges()
            Next
        End Using
    End Sub
End Module

Public Module basFunction
    Public Function GetNewGUID() As String
        Return Guid.NewGuid().ToString()
    End Function
End Module

Public Module computeMD5andSHA1
    Public Function SHA1File(ByVal sPath As String) As String
        Return Convert.ToHexString(Security.Cryptography.SHA1.HashData(IO.File.ReadAllBytes(sPath)))
    End Function
End Module

''' <summary>Stand-in for the file server: keeps files under filestore/ in the current directory.</summary>
Public Module FileServer
    Public Sub uploadFileFromWS(ByVal sysParams As String(), ByVal sRoot As String, ByVal sPath As String, ByVal sLocalFile As String, ByVal trans As Object, ByVal sExtra As String)
        Dim sTarget As String = IO.Path.Combine("filestore", sRoot, sPath.Replace("\", "/"))
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sTarget))
        IO.File.Copy(sLocalFile, sTarget, True)
    End Sub
End Module

''' <summary>Stand-in for the cloud SMS gateway: appends each message to sms-outbox.txt in the current directory.</summary>
Public Class AliSmsSend
    Public Function sendSms(ByVal sMobile As String, ByVal sContent As String, ByVal sSignName As String, ByVal sTemplateCode As String) As String
        If sMobile = "" OrElse Not sMobile.All(AddressOf Char.IsDigit) Then Return "invalid mobile number: " & sMobile
        IO.File.AppendAllText("sms-outbox.txt", String.Join(vbTab, sMobile, sSignName, sTemplateCode, sContent) & vbLf)
        Return "OK"
    End Function
End Class
