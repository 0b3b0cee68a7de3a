Namespace Smtp

    ''' <summary>
    ''' Members take 0 to 5 in declared order, so NoAuth is the default value.
    ''' </summary>
    Public Enum SmtpAuthMethod
        NoAuth
        User
        OAuth2Microsoft
        OAuth2MicrosoftGraphApi
        OAuth2GoogleGmail
        Plaintext
    End Enum

    Public Enum EncryptionMethod
        None
        SSL
        STARTTLS
    End Enum

End Namespace
