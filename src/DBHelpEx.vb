Imports System.Data.SqlClient

Public Class DBHelpEx
    Private _sqlConnString As String
    Protected _defaultTimeout As Integer = 36000

    Sub New(connectionStr As String, Optional timeout As Int32 = 36000, Optional Pooling As Boolean = True)
        Dim connBuilder As New SqlConnectionStringBuilder(connectionStr)
        connBuilder.Pooling = Pooling
        _sqlConnString = connBuilder.ConnectionString
        _defaultTimeout = timeout
    End Sub

    Sub New(server As String, user As String, pass As String, dbName As String, Optional timeout As Int32 = 36000, Optional Pooling As Boolean = True)
        _sqlConnString = "Server=" & server & ";Database=" & dbName & ";User Id=" & user & ";Password=" & pass & ";Pooling=" & Pooling.ToString
        _defaultTimeout = timeout
    End Sub

    Public Function GetConnecString() As String
        Return _sqlConnString
    End Function

    Private _connectDBName As String

    Public Sub ChangeConnectDB(ByVal databaseName As String)
        _connectDBName = databaseName
    End Sub

    'Thực thi query, không cần kết quả trả về của lệnh, các tham số sql truyền vào qua list paramsList
    Public Sub ExeQuery(ByVal sql As String, Optional ByVal paramsList As List(Of SqlParameter) = Nothing, Optional cmdType As CommandType = CommandType.Text)
        Using sqlConn = New SqlConnection(_sqlConnString)
            sqlConn.Open()
            If Not String.IsNullOrWhiteSpace(_connectDBName) Then
                If _connectDBName <> sqlConn.Database Then
                    sqlConn.ChangeDatabase(_connectDBName)
                End If
            End If
            Using sqlCmd As New SqlCommand(sql, sqlConn)
                sqlCmd.CommandTimeout = _defaultTimeout
                sqlCmd.CommandType = cmdType
                If Not paramsList Is Nothing AndAlso paramsList.Count > 0 Then
                    For Each p As SqlParameter In paramsList
                        sqlCmd.Parameters.Add(p)
                    Next
                End If
                sqlCmd.ExecuteNonQuery()
                sqlConn.Close()
            End Using
        End Using
    End Sub

    'Thực thi với câu lệnh mẫu sql truyền vào. Sau đó dùng prepare để tối ưu, thay giá trị giữa các lần lặp, với các giá trị sql truyền qua list sql param
    'Khi bind giá trị bằng param thì các giá trị phải là kiểu chuẩn, ko được sử dụng các hàm 
    Public Sub ExeQueryWithPrepare(ByVal sql As String, ByVal paramsExecList() As List(Of SqlParameter), Optional ByVal cmdType As CommandType = CommandType.Text)
        If paramsExecList Is Nothing OrElse paramsExecList.Length = 0 Then Exit Sub
        Using sqlConn = New SqlConnection(_sqlConnString)
            sqlConn.Open()

            If Not String.IsNullOrWhiteSpace(_connectDBName) Then
                If _connectDBName <> sqlConn.Database Then
                    sqlConn.ChangeDatabase(_connectDBName)
                End If
            End If

            'Build câu lẹnhj thực thi với prepare phù hợp
            Dim sqlCmd As New SqlCommand(sql, sqlConn)
            sqlCmd.CommandTimeout = _defaultTimeout
            sqlCmd.CommandType = cmdType
            'Tham số lần đầu truyền vào:
            Dim params = paramsExecList(0)
            'Bỏ tham số đầu tiên ra và chuyển về lại mảng
            paramsExecList = paramsExecList.Skip(1).ToArray
            If Not params Is Nothing AndAlso params.Count > 0 Then
                For Each p As SqlParameter In params
                    sqlCmd.Parameters.Add(p)
                Next
            End If
            sqlCmd.Prepare()
            sqlCmd.ExecuteNonQuery()
            'Thực hiện câu lệnh với từng phần tử có trong paramExecList, nếu có
            For Each paramList1 In paramsExecList
                If paramList1.Count <> params.Count Then
                    Continue For
                End If
                For Each pItem As SqlParameter In paramList1
                    sqlCmd.Parameters(pItem.ParameterName).Value = pItem.Value
                Next
                sqlCmd.ExecuteNonQuery()
            Next
            sqlConn.Close()
        End Using
    End Sub

    'Tương tự như ExeQuery - Nhưng trả về kết quả là một dataset
    Public Function SelectQuery(ByVal sql As String, Optional ByVal paramsList As List(Of SqlParameter) = Nothing, Optional ByVal cmdType As CommandType = CommandType.Text) As DataSet
        Using sqlConn = New SqlConnection(_sqlConnString)
            sqlConn.Open()
            If Not String.IsNullOrWhiteSpace(_connectDBName) Then
                If _connectDBName <> sqlConn.Database Then
                    sqlConn.ChangeDatabase(_connectDBName)
                End If
            End If
            Using sqlCmd As New SqlCommand(sql, sqlConn)
                sqlCmd.CommandTimeout = _defaultTimeout
                sqlCmd.CommandType = cmdType
                If Not paramsList Is Nothing AndAlso paramsList.Count > 0 Then
                    For Each p As SqlParameter In paramsList
                        sqlCmd.Parameters.Add(p)
                    Next
                End If
                Using da As New SqlDataAdapter(sqlCmd)
                    Dim ds As New DataSet
                    da.Fill(ds)
                    sqlConn.Close()
                    Return ds
                End Using
            End Using
        End Using
    End Function

    Public Function CreateSqlParam(ByVal name As String, ByVal dbType As SqlDbType, ByVal size As Int32, ByVal val As Object) As SqlParameter
        Dim p As New SqlParameter(name, dbType, size)
        p.Value = val
        Return p
    End Function
End Class
