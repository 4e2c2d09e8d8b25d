Public Module StringModule

    Public Function Base64ToBA(ByVal Base64Number As String) As Byte()
        Return Convert.FromBase64String(Base64Number)
    End Function

    ''' <summary>
    ''' The decoded bytes as hex digits, for example "AQI=" gives "0102".
    ''' </summary>
    Public Function Base64ToHEX(ByVal Base64Number As String) As String
        Return BitConverter.ToString(Base64ToBA(Base64Number)).Replace("-", "")
    End Function

    ''' <summary>
    ''' The hex digits of the decoded bytes read as one number, for example "AQI=" gives 258.
    ''' </summary>
    Public Function Base64ToInteger(ByVal Base64Number As String) As Long
        Return Convert.ToInt64(Base64ToHEX(Base64Number), 16)
    End Function

End Module
