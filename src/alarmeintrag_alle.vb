''' <summary>
''' Plain data classes for alarm records and the response envelopes around them, with no logic;
''' Divera_EinsatzAll and Divera_EinsatzLast differ only in whether data holds a keyed collection or
''' a single record.
''' </summary>
Public Class Divera_EinsatzV2
    Public id As Integer
    Public foreign_id As String
    Public title As String
    Public text As String
    Public address As String
    Public lat As Double = 0.0
    Public lng As Double = 0.0
    ''' <summary>
    ''' Unlike Divera_Einsatz, priority here is a Boolean, and this record adds editable,
    ''' answerable, hidden, deleted and closed flags.
    ''' </summary>
    Public priority As Boolean
    Public editable As Boolean
    Public answerable As Boolean
    Public notification_type As Integer
    Public cluster As List(Of Integer)
    Public vehicle As List(Of Integer)
    Public group As List(Of String)
    Public user_cluster_relation As List(Of Integer)
    Public hidden As Boolean
    Public deleted As Boolean
    Public closed As Boolean
    Public ts_create As Integer
    Public ts_update As Integer
    '    "id": 440,
    '    "foreign_id": "",
    '    "title": "f4-t",
    '    "text": "",
    '    "address": "",
    '    "lat": 0,
    '    "lng": 0,
    '    "priority": false,
    '    "editable": true,
    '    "answerable": true,
    '    "notification_type": 1,
    '    "cluster": [],
    '    "vehicle": [
    '        30,
    '        35,
    '        36
    '    ],
    '    "group": [],
    '    "hidden": false,
    '    "deleted": false,
    '    "closed": false,
    '    "ts_create": 1747119000,
    '    "ts_update": 1747121831
End Class
''' <summary>
''' Wraps a single record under the field Einsatz, with nothing else alongside it.
''' </summary>
Public Class Divera_EinsatzItem
    Public Einsatz As Divera_EinsatzV2
End Class
Public Class Divera_EinsatzData
    ''' <summary>
    ''' Items are looked up by String key, sorting is a separate Integer array, and both start as
    ''' Nothing until assigned.
    ''' </summary>
    Public items As Dictionary(Of String, Divera_EinsatzV2)
    Public sorting As Integer()
End Class
Public Class Divera_EinsatzAll
    Public success As Boolean
    Public data As Divera_EinsatzData
    Public ucr As Integer
End Class
Public Class Divera_EinsatzLast
    Public success As Boolean
    Public data As Divera_EinsatzV2
    Public ucr As Integer
End Class
