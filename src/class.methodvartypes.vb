' Holds one method variable type record: an id, a name and four status flags, all exposed as plain
' read/write properties. The constructor calls Clear, which puts a placeholder into the id and
' name only. The flags keep their Boolean default of False. assign makes this object match another
' by copying each property in turn.
Imports ADP400.classops

Public Class classmethodvariabletype

#Region "variables"
    Private _id As String
    Private _name As String
    'user selectable or readonly
    Private _protected As Boolean
    'is it standard delivered, or placed by the user
    Private _userdefined As Boolean
    Private _archived As Boolean
    Private _deleted As Boolean


    Private xmlfilepath1 As String = "\Application Data\ADP400\Templates\Methods\VariableTypes\"
    Public currentver As Integer = 1
#End Region

#Region " properties"

    Public Property id() As String
        Get
            Return _id
        End Get
        Set(ByVal Value As String)
            _id = Value
        End Set
    End Property

    Public Sub New()
        Call Me.Clear()
    End Sub


    ''' <summary>
    ''' Only id and name are reset to "????". The four flags keep their current values, so calling
    ''' Clear on a used object does not clear protected, userdefined, archived or deleted.
    ''' </summary>
    Public Sub Clear()

        id = "????"
        name = "????"

    End Sub

    Public Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    Public Property [protected]() As Boolean
        Get
            Return _protected
        End Get
        Set(ByVal Value As Boolean)
            _protected = Value
        End Set
    End Property

    Public Property userdefined() As Boolean
        Get
            Return _userdefined
        End Get
        Set(ByVal Value As Boolean)
            _userdefined = Value
        End Set
    End Property

    Public Property archived() As Boolean
        Get
            Return _archived
        End Get
        Set(ByVal Value As Boolean)
            _archived = Value
        End Set
    End Property


    Public Property deleted() As Boolean
        Get
            Return _deleted
        End Get
        Set(ByVal Value As Boolean)
            _deleted = Value
        End Set
    End Property

#End Region

#Region " operations"

    ''' <summary>
    ''' Copies property by property from Value, which must not be Nothing or the first read raises a
    ''' NullReferenceException. Any new field added to the class must also be added here, or copies
    ''' will silently lose it.
    ''' </summary>
    Public Sub assign(ByVal Value As classmethodvariabletype)
        Me.id = Value.id

        Me.name = Value.name
        Me.protected = Value.protected
        Me.userdefined = Value.userdefined
        Me.archived = Value.archived
        Me.deleted = Value.deleted
    End Sub

#End Region

End Class
