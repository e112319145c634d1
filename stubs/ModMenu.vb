' Stand-in for the mod-menu script that other scripts join with "add": not that script.
' It answers "add" with "added", keeps the scripts added, and sends them "menu" or
' "closemenu" when the host tells it to.
Public Class ModMenu
    Inherits GTA.Script

    Public ReadOnly Added As New List(Of String)

    Public Sub New()
        GUID = New Guid("54934b85-ffff-ffff-ffff-1051db2f6b29")
        BindScriptCommand("add", AddressOf add)
    End Sub

    Private Sub add(sender As GTA.Script, Parameter As GTA.ObjectCollection)
        Dim modGuid = CStr(Parameter(0))
        If Not Added.Contains(modGuid) Then Added.Add(modGuid)
        SendScriptCommand(modGuid, "added")
    End Sub

    ''' <summary>Sends "menu" or "closemenu" to every script added.</summary>
    Public Sub Send(command As String)
        For Each modGuid In Added
            SendScriptCommand(modGuid, command)
        Next
    End Sub
End Class
