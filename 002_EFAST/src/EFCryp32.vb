''' <summary>
''' Declares the integer result codes and two entry points into the native efcryp32 library that
''' encrypt or decrypt a file from one path to another under a key, with a batch-file argument.
''' Callers compare the returned integer against these codes, where zero means success.
''' </summary>
Module EFCryp32
    'Define Crypto Return values
    Public Const giCRYPTO_SUCCESS As Integer = 0

    ''' <summary>
    ''' Each failure code is a distinct nonzero value that callers test against.
    ''' </summary>
    Public Const giCRYPTO_UNKNOWN_FAILURE As Integer = 1
    Public Const giCRYPTO_INVALID_KEY As Integer = 2
    Public Const giCRYPTO_INVALID_DOL_FILE As Integer = 3
    Public Const giCRYPTO_DOL_OPEN_FAILURE As Integer = 4
    Public Const giCRYPTO_DOL_CREATE_FAILURE As Integer = 5
    Public Const giCRYPTO_ATTACHMENT_OPEN_FAILURE As Integer = 6
    Public Const giCRYPTO_ATTACHMENT_CREATE_FAILURE As Integer = 7
    Public Const giCRYPTO_INVALID_ATTACHMENT As Integer = 8
    Public Const giCRYPTO_UNSUPPORTED_CRYPTO_ALGORITHM As Integer = 9
    Public Const giCRYPTO_FAILED_TO_LOAD_BOKLER_DLL As Integer = 10

    ''' <summary>
    ''' The plain-text path comes before the cipher-text path here, and the decrypt call reverses
    ''' that order.
    ''' </summary>
    Public Declare Function EFAST_EncryptDOL Lib "efcryp32" (ByVal KEY As String, ByVal PlainTextPath As String, ByVal CipherTextPath As String, ByVal DOLBatchFile As String) As Integer
    Public Declare Function EFAST_DecryptDOL Lib "efcryp32" (ByVal KEY As String, ByVal CipherTextPath As String, ByVal PlainTextPath As String, ByVal DOLBatchFile As String) As Integer

End Module
