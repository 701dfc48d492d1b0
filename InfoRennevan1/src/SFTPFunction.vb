''' <summary>
''' Direction of an SFTP transfer: fetching from or sending to the server.
''' </summary>
Enum SFTPFunction
    Download
    Upload
End Enum
