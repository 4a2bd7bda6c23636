' A plain stand-in for the game and its script hook, which can't be had here: each native call
' prints a line and acts on state kept in memory, and Script.Main does the host's part.
Imports GTA.Math

Public Class Script
    Public Event Tick As EventHandler
    Public Event Aborted As EventHandler

    ''' <summary>
    ''' Returns at once and ignores ms in this stub, unlike ScriptHookVDotNet, where Wait pauses the
    ''' script for that time.
    ''' </summary>
    Public Shared Sub Wait(ms As Integer)
    End Sub

    ' Runs the scripts in args(0), a frame per input line, whose words say what the player does.
    Public Shared Sub Main(args As String())
        Dim scripts = Reflection.Assembly.LoadFrom(args(0)).GetTypes().Where(Function(t) t.IsSubclassOf(GetType(Script))).Select(Function(t) Activator.CreateInstance(t)).ToList()
        Dim line As String = Console.ReadLine()
        While (line IsNot Nothing)
            Game.m_Words = line.Split(" "c)
            Game.Player.Character.CurrentVehicle = If(Game.m_Words.Contains("vehicle"), New Vehicle(), Nothing)
            For Each s As Script In scripts
                s.TickEvent?.Invoke(s, EventArgs.Empty)
            Next
            line = Console.ReadLine()
        End While
        For Each s As Script In scripts
            s.AbortedEvent?.Invoke(s, EventArgs.Empty)
        Next
    End Sub
End Class

Public NotInheritable Class Game
    Friend Shared m_Words As String() = {}

    Public Shared ReadOnly Property Player As New Player()

    ''' <summary>
    ''' Ignores index and reads no real input, unlike the game, which checks that control in the
    ''' given input group. Here a control counts as pressed only when its name is a word of the
    ''' current input line.
    ''' </summary>
    Public Shared Function IsControlPressed(index As Integer, control As Control) As Boolean
        Return m_Words.Contains(control.ToString())
    End Function
End Class

Public Class Player
    Public ReadOnly Property Character As New Ped()
End Class

Public Class Ped
    Public Property CurrentVehicle As Vehicle
End Class

Public Class Entity
End Class

Public Class Vehicle
    Inherits Entity
End Class

Public Enum Bone
    Root
End Enum

Public Enum Control
    Sprint
End Enum

Namespace Math
    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single
        Public Shared ReadOnly Zero As Vector3
    End Structure
End Namespace

Namespace Native
    Public Enum Hash
        REQUEST_NAMED_PTFX_ASSET
        HAS_NAMED_PTFX_ASSET_LOADED
        REMOVE_NAMED_PTFX_ASSET
        _SET_PTFX_ASSET_NEXT_CALL
        START_PARTICLE_FX_LOOPED_ON_ENTITY
        START_PARTICLE_FX_LOOPED_ON_ENTITY_BONE
        START_PARTICLE_FX_LOOPED_AT_COORD
        DOES_PARTICLE_FX_LOOPED_EXIST
        SET_PARTICLE_FX_LOOPED_COLOUR
        SET_PARTICLE_FX_LOOPED_ALPHA
        STOP_PARTICLE_FX_LOOPED
        REMOVE_PARTICLE_FX_IN_RANGE
        GET_ENTITY_BONE_INDEX_BY_NAME
    End Enum

    Public NotInheritable Class [Function]
        Private Shared m_Assets As New HashSet(Of String)
        ' Each effect's handle, never reused, and where it stands.
        Private Shared m_Effects As New Dictionary(Of Integer, Vector3)
        Private Shared m_LastHandle As Integer

        Public Shared Sub [Call](native As Hash, ParamArray args As Object())
            [Call](Of Object)(native, args)
        End Sub

        ''' <summary>
        ''' Unlike the game, natives here only print their name and arguments and change in-memory
        ''' sets. Natives with no case, such as colour and alpha, do nothing else and return
        ''' Nothing.
        ''' </summary>
        Public Shared Function [Call](Of T)(native As Hash, ParamArray args As Object()) As T
            Dim result As Object = Nothing
            Console.WriteLine(native.ToString() & " " & String.Join(", ", args))
            Select Case native
                Case Hash.REQUEST_NAMED_PTFX_ASSET
                    m_Assets.Add(args(0))
                Case Hash.HAS_NAMED_PTFX_ASSET_LOADED
                    result = m_Assets.Contains(args(0))
                Case Hash.REMOVE_NAMED_PTFX_ASSET
                    m_Assets.Remove(args(0))
                Case Hash.START_PARTICLE_FX_LOOPED_ON_ENTITY To Hash.START_PARTICLE_FX_LOOPED_AT_COORD
                    ' Every entity stands at the origin.
                    m_LastHandle += 1
                    m_Effects(m_LastHandle) = If(TypeOf args(1) Is Entity, Vector3.Zero, New Vector3 With {.X = args(1), .Y = args(2), .Z = args(3)})
                    result = m_LastHandle
                Case Hash.DOES_PARTICLE_FX_LOOPED_EXIST
                    result = m_Effects.ContainsKey(args(0))
                Case Hash.STOP_PARTICLE_FX_LOOPED
                    m_Effects.Remove(args(0))
                Case Hash.REMOVE_PARTICLE_FX_IN_RANGE
                    For Each effect In m_Effects.Where(Function(e) (e.Value.X - args(0)) ^ 2 + (e.Value.Y - args(1)) ^ 2 + (e.Value.Z - args(2)) ^ 2 <= args(3) ^ 2).ToList()
                        m_Effects.Remove(effect.Key)
                    Next
                Case Hash.GET_ENTITY_BONE_INDEX_BY_NAME
                    ' The bones of every vehicle here.
                    result = Array.IndexOf({"chassis", "exhaust"}, args(1))
            End Select
            Return result
        End Function
    End Class
End Namespace
