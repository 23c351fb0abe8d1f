Public Class AutoprovConsts
    ''' <summary>The validation error written by Log.WriteYodaLog.</summary>
    Public Enum ErrorTypes
        None = 0
        InvalidLicenseKey
        InvalidComputerID
        InvalidSchemeGUID
        InvalidVersionID
    End Enum
End Class
