' Wraps one looped particle effect from a named asset and tracks its native handle, where -1 means
' no effect is running. Start only creates an effect while Handle is -1, and both Remove overloads
' set it back to -1, so one instance drives at most one live effect at a time. Load requests the
' asset and waits frame by frame until it is loaded, so call it from script code before Start.
' Unload releases the asset only if it is loaded.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Drawing

Public Class LoopedPTFX
    Private m_Handle As Integer
    Private m_AssetName As String
    Private m_FXName As String
    Private m_Bone As String

    Public Property Handle As Integer
        Get
            Return m_Handle
        End Get
        Private Set(value As Integer)
            m_Handle = value
        End Set
    End Property

    Public Property AssetName As String
        Get
            Return m_AssetName
        End Get
        Private Set(value As String)
            m_AssetName = value
        End Set
    End Property

    Public Property FXName As String
        Get
            Return m_FXName
        End Get
        Private Set(value As String)
            m_FXName = value
        End Set
    End Property

    Public Property Bone As String
        Get
            Return m_Bone
        End Get
        Set(value As String)
            m_Bone = value
        End Set
    End Property

    Public ReadOnly Property Exists As Boolean
        Get
            ' -1 is the not-started value, so the native existence check is skipped before Start
            ' and after Remove.
            If (Handle = -1) Then
                Return False
            Else
                Return [Function].Call(Of Boolean)(Hash.DOES_PARTICLE_FX_LOOPED_EXIST, Handle)
            End If
        End Get
    End Property
    Public ReadOnly Property IsLoaded As Boolean
        Get
            Return [Function].Call(Of Boolean)(Hash.HAS_NAMED_PTFX_ASSET_LOADED, AssetName)
        End Get
    End Property

    Public Sub New(assetName As String, fxName As String, bone As String)
        Handle = -1
        Me.AssetName = assetName
        Me.FXName = fxName
        Me.Bone = bone
    End Sub

    Public Sub Load()
        [Function].Call(Hash.REQUEST_NAMED_PTFX_ASSET, AssetName)

        ' Script.Wait(0) yields one frame per check; the loop never ends if the asset never loads.
        While (Not IsLoaded)
            Script.Wait(0)
        End While
    End Sub

    Public Sub Start(entity As Entity, scale As Single, offset As Vector3, rotation As Vector3, bone As Bone?)
        If (Handle = -1) Then
            ' Sets which asset the next start call takes the effect from, so it must come right
            ' before that call.
            [Function].Call(Hash._SET_PTFX_ASSET_NEXT_CALL, AssetName)

            ' Without a bone the effect attaches to the entity itself; with one, the bone's enum
            ' value is passed as its integer index.
            If Not bone.HasValue Then
                Handle = [Function].Call(Of Integer)(Hash.START_PARTICLE_FX_LOOPED_ON_ENTITY, FXName, entity, offset.X, offset.Y, offset.Z, rotation.X, rotation.Y, rotation.Z, scale, 0, 0, 1)
            Else
                Handle = [Function].Call(Of Integer)(Hash.START_PARTICLE_FX_LOOPED_ON_ENTITY_BONE, FXName, entity, offset.X, offset.Y, offset.Z, rotation.X, rotation.Y, rotation.Z, CInt(bone.Value), scale, 0, 0, 0)
            End If
        End If
    End Sub

    Public Sub Start(entity As Entity, scale As Single)
        ' Nothing makes a Bone? with no value, so this attaches to the entity with no offset or
        ' rotation.
        Start(entity, scale, Vector3.Zero, Vector3.Zero, Nothing)
    End Sub

    Public Sub Start(position As Vector3, scale As Single, rotation As Vector3)
        If (Handle = -1) Then
            [Function].Call(Hash._SET_PTFX_ASSET_NEXT_CALL, AssetName)

            Handle = [Function].Call(Of Integer)(Hash.START_PARTICLE_FX_LOOPED_AT_COORD, FXName, position.X, position.Y, position.Z, rotation.X, rotation.Y, rotation.Z, scale, 0, 0, 0, 0)
        End If
    End Sub

    Public Sub Start(position As Vector3, scale As Single)
        Start(position, scale, Vector3.Zero)
    End Sub

    Public Sub SetColor(rgbColor As Color, alpha As Single)
        ' Colour bytes are scaled to the 0–1 range, for example R = 128 gives about 0.502; alpha
        ' is passed through unchanged.
        [Function].Call(Hash.SET_PARTICLE_FX_LOOPED_COLOUR, Handle, rgbColor.R / 255.0F, rgbColor.G / 255.0F, rgbColor.B / 255.0F, False)
        [Function].Call(Hash.SET_PARTICLE_FX_LOOPED_ALPHA, Handle, alpha)
    End Sub

    Public Sub Remove()
        If (Handle <> -1) Then
            [Function].Call(Hash.STOP_PARTICLE_FX_LOOPED, Handle, 0)

            Handle = -1
        End If
    End Sub

    Public Sub Remove(position As Vector3, radius As Single)
        If (Handle <> -1) Then
            ' Clears every particle effect within the radius of position, not only this one, and
            ' then forgets the handle.
            [Function].Call(Hash.REMOVE_PARTICLE_FX_IN_RANGE, position.X, position.Y, position.Z, radius)

            Handle = -1
        End If
    End Sub

    Public Sub Unload()
        If (IsLoaded) Then
            [Function].Call(Hash.REMOVE_NAMED_PTFX_ASSET, AssetName)
        End If
    End Sub
End Class
