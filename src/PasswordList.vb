Namespace Passwordstate

    ''' <summary>
    ''' Password lists are deleted through this class's single shared method, so no instance is ever
    ''' needed.
    ''' </summary>
    Public Class PasswordList

        ''' <summary>
        ''' Deletes the Password List and its passwords, and audits the deletion with the list's name.
        ''' </summary>
        Public Shared Sub DeletePasswordList(ByVal PasswordListID As Integer, ByVal sPasswordList As String)

            ' The three statements go as one batch through one command, so @PasswordListID is
            ' bound once for both deletes. An ID with no rows deletes nothing, but the audit row
            ' is still written.
            Dim sSQL As String = ""

            ' The Using block closes the connection even when ExecuteNonQuery throws.
            Using SQLConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                SQLConnection.Open()

                sSQL = "DELETE FROM [Passwords] WHERE PasswordListID = @PasswordListID; "
                sSQL &= "DELETE FROM [PasswordLists] WHERE PasswordListID = @PasswordListID; "
                sSQL &= "INSERT INTO [Auditing] (Activity, Description) VALUES (@Activity, @PasswordList) "

                Dim command As SqlCommand = New SqlCommand(sSQL, SQLConnection)
                command.Parameters.AddWithValue("@PasswordListID", PasswordListID)
                command.Parameters.AddWithValue("@Activity", "Password List Deleted")
                ' The audit Description is the name the caller passes, not one read from the
                ' table, so it may differ from the stored name.
                command.Parameters.AddWithValue("@PasswordList", sPasswordList)
                command.ExecuteNonQuery()

            End Using

        End Sub

    End Class

End Namespace
