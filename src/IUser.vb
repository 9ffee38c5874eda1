' Describes a user record as read-only string and Boolean properties, inherits XML round-tripping
' from IDataXMLValues, and pairs it with a factory that creates new instances.
Imports System.ComponentModel

''' <summary>
''' ExpandableObjectConverter lets a property grid show an IUser-typed property as an expandable
''' node with these members listed.
''' </summary>
<TypeConverter(GetType(ExpandableObjectConverter))>
Public Interface IUser
    Inherits IDataXMLValues
    ReadOnly Property RegID As String
    ReadOnly Property OSSystem As String
    ReadOnly Property EnvironmentVersion As String
    ReadOnly Property VersionPositionSaved As String
    ReadOnly Property PrimaryScreenResolution As String
    ReadOnly Property SecondaryScreen As String
    ReadOnly Property IsMultiScreen As Boolean
    ''' <summary>
    ''' HasPlusTools is the only property here that callers can set.
    ''' </summary>
    Property HasPlusTools As Boolean
    ReadOnly Property TimeStampPositionSaved As String
End Interface

Public Interface IUserFactory
    Function CreateNewUser() As IUser
End Interface
