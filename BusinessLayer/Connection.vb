Namespace Common.Connection

    ''' <summary>
    ''' The details of a connection to an ArcSDE geodatabase, either by server, instance and
    ''' database or by a connection file. Used as a dictionary key: Equals and GetHashCode compare
    ''' every field, while ID is the connection's identity as text.
    ''' </summary>
    Public Class EsriGeodatabaseConnection
        Implements IConvertible

        Public Property ServerName As String = String.Empty
        Public Property InstanceName As String = String.Empty
        Public Property DatabaseName As String = String.Empty
        Public Property Version As String = String.Empty
        Public Property Mode As String = String.Empty
        Public Property OSA As Boolean
        Public Property UserName As String = String.Empty
        Public Property Password As String = String.Empty
        Public Property SDEConnectionFilePath As String = String.Empty

        ''' <summary>
        ''' The connection file path when there is one, otherwise server|instance|database|version|user.
        ''' It never holds the password, and ',', ':', '|' and '%' inside the values are escaped
        ''' (for example ':' becomes "%3A") because the ID is stored in "key:value," settings text.
        ''' </summary>
        Public ReadOnly Property ID As String
            Get
                If Not String.IsNullOrEmpty(SDEConnectionFilePath) Then
                    Return Escape(SDEConnectionFilePath)
                End If
                Return String.Join("|", {Escape(ServerName), Escape(InstanceName), Escape(DatabaseName), Escape(Version), Escape(UserName)})
            End Get
        End Property

        Private Shared Function Escape(value As String) As String
            If value Is Nothing Then Return String.Empty
            Return value.Replace("%", "%25").Replace(",", "%2C").Replace(":", "%3A").Replace("|", "%7C")
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, EsriGeodatabaseConnection)
            If other Is Nothing Then Return False
            ' String "=" treats Nothing and "" alike, matching GetHashCode below.
            Return ServerName = other.ServerName AndAlso InstanceName = other.InstanceName AndAlso
                DatabaseName = other.DatabaseName AndAlso Version = other.Version AndAlso
                Mode = other.Mode AndAlso OSA = other.OSA AndAlso UserName = other.UserName AndAlso
                Password = other.Password AndAlso SDEConnectionFilePath = other.SDEConnectionFilePath
        End Function

        Public Overrides Function GetHashCode() As Integer
            Dim hash As Integer = OSA.GetHashCode()
            For Each value In {ServerName, InstanceName, DatabaseName, Version, Mode, UserName, Password, SDEConnectionFilePath}
                ' Shifts, not multiplication: VB checks Integer arithmetic for overflow.
                hash = (hash << 5) Xor (hash >> 27) Xor If(value, String.Empty).GetHashCode()
            Next
            Return hash
        End Function

        ''' <summary>
        ''' Lets a connection be read where text is expected (for example a hashtable key read
        ''' As String); gives its ID.
        ''' </summary>
        Public Shared Widening Operator CType(connection As EsriGeodatabaseConnection) As String
            If connection Is Nothing Then Return Nothing
            Return connection.ID
        End Operator

        ' The operator above only serves conversions the compiler can see. A key read from a
        ' Hashtable "As String" (For Each key As String In table.Keys) is converted at run time by
        ' Microsoft.VisualBasic, which ignores user-defined operators but reads IConvertible; as
        ' String type the connection converts to its ID, and to nothing else.
        Private Function GetTypeCodeForConversion() As TypeCode Implements IConvertible.GetTypeCode
            Return TypeCode.String
        End Function

        Private Function ToStringForConversion(provider As IFormatProvider) As String Implements IConvertible.ToString
            Return ID
        End Function

        Private Function ToTypeForConversion(conversionType As Type, provider As IFormatProvider) As Object Implements IConvertible.ToType
            If conversionType Is GetType(String) OrElse conversionType Is GetType(Object) Then Return ID
            Throw New InvalidCastException()
        End Function

#Region "IConvertible conversions other than String: not valid"
        Private Function ToBoolean(provider As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
            Throw New InvalidCastException()
        End Function
        Private Function ToChar(provider As IFormatProvider) As Char Implements IConvertible.ToChar
            Throw New InvalidCastException()
        End Function
        Private Function ToSByte(provider As IFormatProvider) As SByte Implements IConvertible.ToSByte
            Throw New InvalidCastException()
        End Function
        Private Function ToByte(provider As IFormatProvider) As Byte Implements IConvertible.ToByte
            Throw New InvalidCastException()
        End Function
        Private Function ToInt16(provider As IFormatProvider) As Short Implements IConvertible.ToInt16
            Throw New InvalidCastException()
        End Function
        Private Function ToUInt16(provider As IFormatProvider) As UShort Implements IConvertible.ToUInt16
            Throw New InvalidCastException()
        End Function
        Private Function ToInt32(provider As IFormatProvider) As Integer Implements IConvertible.ToInt32
            Throw New InvalidCastException()
        End Function
        Private Function ToUInt32(provider As IFormatProvider) As UInteger Implements IConvertible.ToUInt32
            Throw New InvalidCastException()
        End Function
        Private Function ToInt64(provider As IFormatProvider) As Long Implements IConvertible.ToInt64
            Throw New InvalidCastException()
        End Function
        Private Function ToUInt64(provider As IFormatProvider) As ULong Implements IConvertible.ToUInt64
            Throw New InvalidCastException()
        End Function
        Private Function ToSingle(provider As IFormatProvider) As Single Implements IConvertible.ToSingle
            Throw New InvalidCastException()
        End Function
        Private Function ToDouble(provider As IFormatProvider) As Double Implements IConvertible.ToDouble
            Throw New InvalidCastException()
        End Function
        Private Function ToDecimal(provider As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
            Throw New InvalidCastException()
        End Function
        Private Function ToDateTime(provider As IFormatProvider) As Date Implements IConvertible.ToDateTime
            Throw New InvalidCastException()
        End Function
#End Region

    End Class

End Namespace
