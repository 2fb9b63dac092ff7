''' <summary>
''' Name the calling application, the license granted and the license mode that KeyController
''' reports.
''' </summary>
Public Enum BoardApplicationEnum
    Client
    Master
    Server
End Enum

Public Enum LicenseEnum
    Full
    User
    Lite
    LitePlus
    Mobile
    Master
    Deny
End Enum

Public Enum LicenseModeEnum
    StandAlone
    NamedUsers
    ContemporaryUsers
End Enum
