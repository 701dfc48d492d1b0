''' <summary>
''' Only REMOTE_HPR_FOLDER starts at the server root; the other names are relative.
''' </summary>
Public Module Constants
    ''' <summary>
    ''' Remote folder path on SFTP server for HPR files
    ''' </summary>
    Public Const REMOTE_HPR_FOLDER As String = "/HPR"
    ''' <summary>
    ''' Subfolder name for machine logs within HPR folder
    ''' </summary>
    Public Const LOGS_SUBFOLDER As String = "logs"
    ''' <summary>
    ''' Remote folder path for price lists
    ''' </summary>
    Public Const REMOTE_PRICE_LISTES_FOLDER As String = "ListesPrix"
    Public Const REMOTE_SQLITE_LISTEPRIX_NAMER As String = "listesprix"
End Module
