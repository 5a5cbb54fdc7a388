''' <summary>
''' Holds five public text fields, name, code, desc, data and units, all filled together by the
''' constructor with no checking or formatting.
''' </summary>
Public Class OBDPID
    Public name As String
    Public code As String
    Public desc As String
    Public data As String
    Public units As String
    Public Sub New(ByVal name As String, ByVal code As String, ByVal desc As String, ByVal data As String, ByVal units As String)
        Me.name = name
        Me.code = code
        Me.desc = desc
        Me.data = data
        Me.units = units
    End Sub

End Class
