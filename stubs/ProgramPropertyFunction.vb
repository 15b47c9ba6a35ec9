' Stand-in for the maker's pRoMiSeProgramProperty library: only the member that this library calls.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace pRoMiSeProgramProperty
    Public Class ProgramPropertyFunction
        ''' <summary>
        ''' The value stored in ProgramProperty for the three keys, else defaultValue.
        ''' </summary>
        Public Shared Function GetProgramPropertyValueInDB(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                           ByVal programTypeID As Integer, ByVal propertyTypeID As Integer, _
                                                           ByVal propertyID As Integer, ByVal defaultValue As Integer) As Integer
            Using cmd As New MySqlCommand("Select PropertyValue From ProgramProperty Where ProgramTypeID = @programTypeID " & _
                                          "AND PropertyTypeID = @propertyTypeID AND PropertyID = @propertyID", objCnn)
                cmd.Parameters.AddWithValue("@programTypeID", programTypeID)
                cmd.Parameters.AddWithValue("@propertyTypeID", propertyTypeID)
                cmd.Parameters.AddWithValue("@propertyID", propertyID)
                Dim value As Object = cmd.ExecuteScalar()
                If value Is Nothing OrElse IsDBNull(value) Then Return defaultValue
                Return CInt(value)
            End Using
        End Function
    End Class
End Namespace
