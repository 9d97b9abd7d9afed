' Stand-in for System.Data.Sql.SqlDataSourceEnumerator, which Mono does not implement (its GetDataSources
' throws NotImplementedException). The build compiles it into the program off Windows, in place of System.Data's.
' It asks the SQL Server Browser on this machine (UDP 1434 of 127.0.0.1; no broadcast), waits a short while
' for answers and returns a row for each instance that answered.
Namespace Global.System.Data.Sql

    Friend NotInheritable Class SqlDataSourceEnumerator

        Public Shared ReadOnly Property Instance As New SqlDataSourceEnumerator()

        Public Function GetDataSources() As DataTable
            Dim Table As New DataTable()
            For Each Column As String In {"ServerName", "InstanceName", "IsClustered", "Version"}
                Table.Columns.Add(Column)
            Next

            Using Udp As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, 0))
                Udp.Client.ReceiveTimeout = 1000
                Udp.Send(New Byte() {3}, 1, New Net.IPEndPoint(Net.IPAddress.Loopback, 1434))
                Try
                    Do
                        Dim From As Net.IPEndPoint = Nothing
                        Dim Answer As Byte() = Udp.Receive(From)
                        For Each Server As String In Text.Encoding.ASCII.GetString(Answer, 3, Answer.Length - 3).Split(New String() {";;"}, StringSplitOptions.RemoveEmptyEntries)
                            Dim Fields() As String = Server.Split(";"c)
                            Dim Row As DataRow = Table.NewRow()
                            For I As Integer = 0 To Fields.Length - 2 Step 2
                                If Table.Columns.Contains(Fields(I)) Then Row(Fields(I)) = Fields(I + 1)
                            Next
                            Table.Rows.Add(Row)
                        Next
                    Loop
                Catch ex As Net.Sockets.SocketException
                    ' No more answers in time, or no SQL Server Browser here.
                End Try
            End Using
            Return Table
        End Function

    End Class

End Namespace
