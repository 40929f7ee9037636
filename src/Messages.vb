''' <summary>
''' Holds fixed user-facing error texts as public constants, covering Exchange credentials, access,
''' session reading, the configured server address and authentication. The constants declared
''' without a type take String from their values.
''' </summary>
Public Class Messages

    Public Const InvalidExchangeInformation As String = "Invalid exchange user information."
    Public Const ErrorAccessingExchange As String = "Error accessing exchange."
    Public Const ErrorReadingDocSessions = "Could not read session information."
    Public Const ExchangeURLNotSet = "Exchange server address not set in the Office configuration."
    Public Const ExchangeURLInvalid = "Invalid exchange server address set in the Office configuration."
    Public Const ErrorDuringOWAAuth = "Error occurred while trying exchange authentication."

End Class
