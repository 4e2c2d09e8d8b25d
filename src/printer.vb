Public Class printer

    ''' <summary>
    ''' 64 on a 64-bit operating system, else 32.
    ''' </summary>
    Public Shared ReadOnly Property WindowsRunningMode As Integer
        Get
            If Environment.Is64BitOperatingSystem Then
                Return 64
            End If
            Return 32
        End Get
    End Property

End Class
