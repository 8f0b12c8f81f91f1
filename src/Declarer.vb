Module Declarer

    ''' <summary>
    ''' The module has no access modifier, so these stay assembly-internal.
    ''' </summary>
    Public Const EFN As String = "TALMELIX .NET SMTP Component"
    Public Const MAIN_VER As String = "2.0"
    Public Const BUILD_VER As String = "060"
    Public Const COPYRIGHT As String = "2004-2019"
    Public Const HOMEPAGE As String = "https://www.mailer.example/smtp-component/"

End Module
