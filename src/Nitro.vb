Imports GTA
Imports GTA.Math
Imports GTA.Native

''' <summary>
''' The script that the host starts: the nitro flame burns at the exhaust while the player sits in
''' a vehicle and holds Sprint.
''' </summary>
Public Class Nitro
    Inherits Script

    Private m_Flame As New LoopedPTFX("veh_xs_vehicle_mods", "veh_nitrous", "exhaust")

    Public Sub New()
        AddHandler Tick, AddressOf OnTick
        AddHandler Aborted, AddressOf OnAborted
    End Sub

    Private Sub OnTick(sender As Object, e As EventArgs)
        Try
            Dim vehicle As Vehicle = Game.Player.Character.CurrentVehicle
            If (vehicle IsNot Nothing AndAlso Game.IsControlPressed(2, Control.Sprint)) Then
                m_Flame.Load()
                m_Flame.Start(vehicle, 1.0F, Vector3.Zero, Vector3.Zero, [Function].Call(Of Integer)(Hash.GET_ENTITY_BONE_INDEX_BY_NAME, vehicle, m_Flame.Bone))
            Else
                m_Flame.Remove()
            End If
        Catch ex As Exception
            Logger.Log(ex.ToString())
        End Try
    End Sub

    Private Sub OnAborted(sender As Object, e As EventArgs)
        m_Flame.Remove()
        m_Flame.Unload()
    End Sub
End Class
