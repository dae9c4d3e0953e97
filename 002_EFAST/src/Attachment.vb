''' <summary>
''' Holds the settings for one attachment to a filing: the file or text it carries, its format and
''' kind, the page it belongs to and what it is attached to. Attachments assigns Parent whenever an
''' instance is added or set by index. Attachments also reads Key in Add to look for an existing
''' entry before adding.
''' </summary>
<ComClass("1A86D542-F303-4bf8-B2C8-A05B5162A499", "9AC88A5F-89D5-4b84-9637-166CE8255867", "D514DB08-C933-4806-A1CB-017507E9D525")> Public Class Attachment

    ''' <summary>
    ''' These repeat the GUIDs in the ComClass attribute above, and COM clients bind to those
    ''' identities, so any change must be made in both places.
    ''' </summary>
    Public Const ClassId As String = "1A86D542-F303-4bf8-B2C8-A05B5162A499"
    Public Const InterfaceId As String = "9AC88A5F-89D5-4b84-9637-166CE8255867"
    Public Const EventsId As String = "D514DB08-C933-4806-A1CB-017507E9D525"

    Private _PageIndex As Integer
    ''' <summary>
    ''' Enum fields start at zero, so a new instance reports ActuarialAttachment, DOC and Filing
    ''' until they are set.
    ''' </summary>
    Private _Attachment_Type As Att_Types
    Private _FileName As String ' Filename
    Private _Field As String
    Private _AttText As String ' Text Field to hold Att Name or model of Text
    Private _Attachment_Format As Att_Format
    Private _AttachTo As Att_To
    Private _Parent As Object
    Private _Key As String

    Public Property Attachment_Format() As EFAST.Att_Format
        Get
            Attachment_Format = _Attachment_Format
        End Get
        Set(ByVal Value As EFAST.Att_Format)
            _Attachment_Format = Value
        End Set
    End Property
    Public Property AttText() As String
        Get
            AttText = _AttText
        End Get
        Set(ByVal Value As String)
            _AttText = Value
        End Set
    End Property
    Public Property Field() As String
        Get
            Field = _Field
        End Get
        Set(ByVal Value As String)
            _Field = Value
        End Set
    End Property
    Public Property FileName() As String
        Get
            FileName = _FileName
        End Get
        Set(ByVal Value As String)
            _FileName = Value
        End Set
    End Property
    Public Property Attachment_Type() As EFAST.Att_Types
        Get
            Attachment_Type = _Attachment_Type
        End Get
        Set(ByVal Value As EFAST.Att_Types)
            _Attachment_Type = Value
        End Set
    End Property
    Public Property PageIndex() As Integer
        Get
            PageIndex = _PageIndex
        End Get
        Set(ByVal Value As Integer)
            _PageIndex = Value
        End Set
    End Property
    Public Property AttachTo() As EFAST.Att_To
        Get
            Return _AttachTo
        End Get
        Set(ByVal Value As EFAST.Att_To)
            _AttachTo = Value
        End Set
    End Property
    ''' <summary>
    ''' Friend, so only code in this assembly can set it; Attachments copies its own Parent here
    ''' rather than a reference to the collection.
    ''' </summary>
    Friend Property Parent() As Object
        Get
            Return _Parent
        End Get
        Set(ByVal Value As Object)
            _Parent = Value
        End Set
    End Property
    Friend Function Key() As String
        Return _Key
    End Function
End Class
