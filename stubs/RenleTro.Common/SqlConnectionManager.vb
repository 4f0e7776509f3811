' Stand-in for the maker's RenleTro.Data library (not to be had): helpers that read database
' values with a default for DBNull.
Namespace RenleTro.Data

    Public Class SqlConnectionManager
        Public Shared Function GetBooleanValue(Value As Object, DefaultValue As Boolean) As Boolean
            Return If(Value Is Nothing OrElse IsDBNull(Value), DefaultValue, Convert.ToBoolean(Value))
        End Function

        Public Shared Function GetDoubleValue(Value As Object, DefaultValue As Double) As Double
            Return If(Value Is Nothing OrElse IsDBNull(Value), DefaultValue, Convert.ToDouble(Value))
        End Function

        Public Shared Function GetIntegerValue(Value As Object, DefaultValue As Integer) As Integer
            Return If(Value Is Nothing OrElse IsDBNull(Value), DefaultValue, Convert.ToInt32(Value))
        End Function
    End Class

End Namespace
