' Stands in for the game (ScriptHookVDotNet v2 API) so the script builds and runs here; no part of the script.
' An entity is a record of its properties; Host's frames move it (see Host.vb).
Imports GTA.Math

Namespace GTA

    Public MustInherit Class Entity
        Public ReadOnly Property Handle As Integer
        Public Property Model As Model
        Public Property IsVisible As Boolean = True
        Public Property FreezePosition As Boolean
        Public Property Health As Integer
        Public Property MaxHealth As Integer
        Friend HasCollision As Boolean = True
        Friend HasGravity As Boolean = True
        Friend BulletProof As Boolean
        Friend OnFire As Boolean
        Friend MaxSpeed As Single = Single.MaxValue
        Friend ReadOnly Anims As New List(Of Anim)
        ' What holds this entity: an attachment, or (InVehicle) the vehicle a ped sits in, ParentBone being the seat's bone.
        Friend Parent As Entity
        Friend ParentBone As Integer
        Friend ParentOffset, ParentRotation As Vector3
        Friend InVehicle As Boolean
        Private _position, _rotation, _velocity As Vector3

        Friend Sub New(model As Model, position As Vector3, health As Integer)
            Me.Model = model
            _position = position
            Me.Health = health
            MaxHealth = health
            Handle = Host.Register(Me)
        End Sub

        Private Function Held() As Boolean
            Return Parent IsNot Nothing AndAlso Parent.Exists()
        End Function

        Public Property Position As Vector3
            Get
                If Held() Then Return Parent.GetOffsetInWorldCoords(Parent.BoneOffset(ParentBone) + ParentOffset)
                Return _position
            End Get
            Set(value As Vector3)
                _position = value
            End Set
        End Property

        ''' <summary>Degrees: X pitch, Y roll, Z yaw (the heading).</summary>
        Public Property Rotation As Vector3
            Get
                If Held() Then Return Parent.Rotation + ParentRotation
                Return _rotation
            End Get
            Set(value As Vector3)
                _rotation = value
            End Set
        End Property

        Public Property Velocity As Vector3
            Get
                If Held() Then Return Parent.Velocity
                Return _velocity
            End Get
            Set(value As Vector3)
                _velocity = value
            End Set
        End Property

        Public Property Heading As Single
            Get
                Return ((Rotation.Z Mod 360) + 360) Mod 360
            End Get
            Set(value As Single)
                _rotation.Z = value
            End Set
        End Property

        Public ReadOnly Property IsDead As Boolean
            Get
                Return Health <= 0
            End Get
        End Property

        Public ReadOnly Property IsAlive As Boolean
            Get
                Return Not IsDead
            End Get
        End Property

        Public ReadOnly Property IsInAir As Boolean
            Get
                Return Not Held() AndAlso Position.Z > Host.RestZ(Position, RestHeight) + 0.5F
            End Get
        End Property

        Public ReadOnly Property IsInWater As Boolean
            Get
                Dim h As Single
                Return Host.WaterAt(Position, h) AndAlso Position.Z - RestHeight < h
            End Get
        End Property

        Public Function Exists() As Boolean
            Dim e As Entity = Nothing
            Return Host.Entities.TryGetValue(Handle, e) AndAlso e Is Me
        End Function

        Public Shared Function Exists(entity As Entity) As Boolean
            Return entity IsNot Nothing AndAlso entity.Exists()
        End Function

        Public Sub Delete()
            If Exists() Then Host.Entities.Remove(Handle)
        End Sub

        ''' <summary>
        ''' The body is empty, so the entity stays until Delete; ScriptHookVDotNet instead marks it
        ''' with SET_ENTITY_AS_NO_LONGER_NEEDED, which lets the game remove it on its own.
        ''' </summary>
        Public Sub MarkAsNoLongerNeeded()
        End Sub

        ''' <summary>
        ''' The body is empty because this stub keeps no alpha; ScriptHookVDotNet resets the
        ''' entity's transparency in the game.
        ''' </summary>
        Public Sub ResetAlpha()
        End Sub

        Public Function GetOffsetInWorldCoords(offset As Vector3) As Vector3
            Return Position + Geo.Rotate(offset, Rotation)
        End Function

        Public Function GetOffsetFromWorldCoords(worldCoords As Vector3) As Vector3
            Return Geo.Rotate(worldCoords - Position, Rotation, True)
        End Function

        Public Sub AttachTo(entity As Entity, boneIndex As Integer, Optional position As Vector3 = Nothing, Optional rotation As Vector3 = Nothing)
            If entity Is Nothing Then Return
            InVehicle = False
            Parent = entity
            ParentBone = boneIndex
            ParentOffset = position
            ParentRotation = rotation
        End Sub

        Public Sub Detach()
            If Not IsAttached() Then Return
            _position = Position
            _rotation = Rotation
            _velocity = Parent.Velocity
            Parent = Nothing
        End Sub

        Public Function IsAttached() As Boolean
            Return Held() AndAlso Not InVehicle
        End Function

        Public Function IsAttachedTo(entity As Entity) As Boolean
            Return IsAttached() AndAlso Parent Is entity
        End Function

        ''' <summary>A push: adds the direction to the velocity.</summary>
        Public Sub ApplyForce(direction As Vector3, Optional rotation As Vector3 = Nothing)
            ' The rotation argument is ignored and the direction is added straight to the
            ' velocity; in ScriptHookVDotNet both go to the game's force native, and the game's
            ' physics decide the result.
            _velocity += direction
        End Sub

        Public Sub ApplyForceRelative(direction As Vector3, Optional rotation As Vector3 = Nothing)
            ' The rotation argument is ignored here too; only the direction, turned by the
            ' entity's own rotation, is added to the velocity.
            _velocity += Geo.Rotate(direction, Me.Rotation)
        End Sub

        Public Function IsTouching(entity As Entity) As Boolean
            ' Two spheres of Radius each, plus 0.1 m, stand in for the game's contact check, so
            ' entities close to each other count as touching even when they do not collide.
            Return entity IsNot Nothing AndAlso Position.DistanceTo(entity.Position) <= Radius + entity.Radius + 0.1F
        End Function

        Public Shared Operator =(a As Entity, b As Entity) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(a As Entity, b As Entity) As Boolean
            Return a IsNot b
        End Operator

        ''' <summary>Radius of the sphere that raycasts and touches use.</summary>
        Friend Overridable ReadOnly Property Radius As Single
            Get
                Dim d = Model.GetDimensions()
                Return System.Math.Max(0.25F, (d.X + d.Y) / 4)
            End Get
        End Property

        ''' <summary>Height of Position above the ground when the entity rests on it.</summary>
        Friend Overridable ReadOnly Property RestHeight As Single
            Get
                Return 0
            End Get
        End Property

        ''' <summary>Offset of a bone (by index) in the entity's own frame.</summary>
        Friend Overridable Function BoneOffset(index As Integer) As Vector3
            Return Vector3.Zero
        End Function

        Friend Function FindAnim(dict As String, name As String) As Anim
            Return Anims.Find(Function(a) a.Dict = dict AndAlso a.Name = name)
        End Function

        ''' <summary>A new animation replaces those of its slot: full body, or upper body/secondary (flags 16, 32).</summary>
        Friend Sub PlayAnim(dict As String, name As String, flags As Integer)
            Dim secondary = (flags And 48) <> 0
            Anims.RemoveAll(Function(a) ((a.Flags And 48) <> 0) = secondary)
            Anims.Add(New Anim With {.Dict = dict, .Name = name, .Flags = flags})
        End Sub

        ''' <summary>One frame of dt game seconds: animations advance, a free entity moves, falls and rests on the ground or water.</summary>
        Friend Sub [Step](dt As Single)
            Anims.RemoveAll(Function(a) a.Advance(dt))
            If Held() OrElse FreezePosition Then Return
            Dim was = _position
            _position += _velocity * dt
            ' A wall stops what moves into it; it may still move up or down along it.
            If Host.InWall(_position, RestHeight) AndAlso Not Host.InWall(was, RestHeight) Then _position.X = was.X : _position.Y = was.Y
            Dim rest = Host.RestZ(_position, RestHeight)
            If _position.Z <= rest Then
                _position.Z = rest
                If _velocity.Z < 0 Then _velocity.Z = 0
                Dim friction = System.Math.Max(0F, 1 - 5 * dt)
                _velocity.X *= friction
                _velocity.Y *= friction
            ElseIf HasGravity Then
                _velocity.Z -= 9.81F * dt
            End If
            If _velocity.Length() > MaxSpeed Then _velocity = Vector3.Normalize(_velocity) * MaxSpeed
        End Sub
    End Class

    Friend Class Anim
        Friend Dict, Name As String
        Friend Flags As Integer
        Friend Phase As Single
        Friend Speed As Single = 1

        ''' <summary>Moves the phase on; True when the animation has ended (flag 1 loops, flag 2 holds the end).</summary>
        Friend Function Advance(dt As Single) As Boolean
            Phase += dt * Speed / Host.AnimationLength
            If Phase < 1 Then Return False
            If (Flags And 1) <> 0 Then
                Phase -= CSng(System.Math.Floor(Phase))
            ElseIf (Flags And 2) <> 0 Then
                Phase = 1
            Else
                Return True
            End If
            Return False
        End Function
    End Class

    Public Class Ped
        Inherits Entity
        Public ReadOnly Property Task As Tasks
        Public ReadOnly Property Weapons As New WeaponCollection()
        Public Property Armor As Integer
        Public Property CanRagdoll As Boolean = True
        Public Property CanSwitchWeapons As Boolean = True
        Public Property AlwaysKeepTask As Boolean
        Public Property RelationshipGroup As Integer
        Friend CombatTarget As Ped
        Friend RagdollUntil As Double
        Friend ReadOnly Variations As New Dictionary(Of Integer, Integer())

        ' Bone id -> offset in the ped's frame (Position is the pelvis, 1 m above the feet).
        Private Shared ReadOnly Bones As New Dictionary(Of Integer, Vector3) From {
            {Bone.SKEL_ROOT, Vector3.Zero}, {Bone.SKEL_Spine1, New Vector3(0, 0, 0.2F)}, {Bone.SKEL_Head, New Vector3(0, 0.05F, 0.65F)},
            {Bone.SKEL_R_UpperArm, New Vector3(0.2F, 0, 0.45F)}, {Bone.SKEL_L_UpperArm, New Vector3(-0.2F, 0, 0.45F)},
            {Bone.RB_R_ArmRoll, New Vector3(0.25F, 0, 0.3F)}, {Bone.RB_L_ArmRoll, New Vector3(-0.25F, 0, 0.3F)},
            {Bone.SKEL_R_Forearm, New Vector3(0.3F, 0, 0.15F)}, {Bone.SKEL_L_Forearm, New Vector3(-0.3F, 0, 0.15F)},
            {Bone.RB_R_ForeArmRoll, New Vector3(0.32F, 0.02F, 0.05F)},
            {Bone.SKEL_R_Hand, New Vector3(0.35F, 0.05F, -0.05F)}, {Bone.SKEL_L_Hand, New Vector3(-0.35F, 0.05F, -0.05F)},
            {Bone.SKEL_R_Calf, New Vector3(0.12F, 0, -0.5F)}, {Bone.SKEL_L_Calf, New Vector3(-0.12F, 0, -0.5F)},
            {Bone.SKEL_R_Foot, New Vector3(0.12F, 0.05F, -0.92F)}, {Bone.SKEL_L_Foot, New Vector3(-0.12F, 0.05F, -0.92F)}}

        Friend Sub New(model As Model, position As Vector3)
            MyBase.New(model, position, 200)
            Task = New Tasks(Me)
        End Sub

        Public ReadOnly Property IsHuman As Boolean
            Get
                Return Model.IsHuman
            End Get
        End Property

        Public ReadOnly Property IsRagdoll As Boolean
            Get
                Return Host.GameTime < RagdollUntil
            End Get
        End Property

        ''' <summary>
        ''' All three are always False in this stub; in ScriptHookVDotNet each asks the game about
        ''' the ped's current state.
        ''' </summary>
        Public ReadOnly Property IsGettingUp As Boolean = False
        Public ReadOnly Property IsClimbing As Boolean = False
        Public ReadOnly Property IsVaulting As Boolean = False

        Public ReadOnly Property CurrentVehicle As Vehicle
            Get
                Return If(InVehicle AndAlso Parent IsNot Nothing AndAlso Parent.Exists(), DirectCast(Parent, Vehicle), Nothing)
            End Get
        End Property

        Public Function GetBoneCoord(bone As Bone, Optional offset As Vector3 = Nothing) As Vector3
            Return GetOffsetInWorldCoords(BoneOffset(bone) + offset)
        End Function

        Public Function GetBoneIndex(bone As Bone) As Integer
            Return If(Bones.ContainsKey(bone), CInt(bone), -1)
        End Function

        Public Function IsInCombatAgainst(target As Ped) As Boolean
            Return target IsNot Nothing AndAlso CombatTarget Is target
        End Function

        Public Function GetRelationshipWithPed(other As Ped) As Relationship
            Return If(IsInCombatAgainst(other), Relationship.Hate, Relationship.Neutral)
        End Function

        Friend Overrides ReadOnly Property Radius As Single
            Get
                Return 0.5F
            End Get
        End Property

        Friend Overrides ReadOnly Property RestHeight As Single
            Get
                Return 1
            End Get
        End Property

        ''' <summary>For peds a bone index is the bone id (GET_PED_BONE_INDEX answers the id).</summary>
        Friend Overrides Function BoneOffset(index As Integer) As Vector3
            Dim v As Vector3
            Return If(Bones.TryGetValue(index, v), v, Vector3.Zero)
        End Function

        Friend ReadOnly Property PedType As Integer
            Get
                If Model.Name Like "player_*" Then Return 0
                If Model.Name Like "*cop*" Then Return 6
                Return If(IsHuman, 4, 28)
            End Get
        End Property

        Friend Sub Damage(amount As Integer)
            If amount > 0 Then Health = System.Math.Max(0, Health - amount)
        End Sub

        Friend Sub Ragdoll(ms As Integer)
            If CanRagdoll Then RagdollUntil = System.Math.Max(RagdollUntil, Host.GameTime + ms)
        End Sub

        ''' <summary>Seats the ped (seat -1 is the driver); whoever sat there gets out.</summary>
        Friend Sub EnterVehicle(veh As Vehicle, seat As Integer)
            If veh Is Nothing Then Return
            Dim other = veh.GetPedOnSeat(CType(seat, VehicleSeat))
            If other IsNot Nothing AndAlso other IsNot Me Then other.LeaveVehicle()
            AttachTo(veh, Vehicle.SeatBone(seat))
            InVehicle = True
            Velocity = Vector3.Zero
        End Sub

        ''' <summary>Gets out at once, on the side of the seat.</summary>
        Friend Sub LeaveVehicle()
            Dim v = CurrentVehicle
            If v Is Nothing Then Return
            Dim side = If(ParentBone Mod 2 = 1, -1.5F, 1.5F)
            Dim p = v.GetOffsetInWorldCoords(New Vector3(side, 0, 0))
            Parent = Nothing
            InVehicle = False
            Position = New Vector3(p.X, p.Y, Host.RestZ(p, RestHeight))
            Velocity = Vector3.Zero
        End Sub
    End Class

    Public Class Vehicle
        Inherits Entity
        Public Property EngineHealth As Single = 1000
        Public Property PetrolTankHealth As Single = 1000
        Public Property EngineCanDegrade As Boolean = True
        ' Bone indices 1..4 are these seat bones; seat s (-1 driver, 0 passenger, 1, 2 rear) is bone s + 2.
        Friend Shared ReadOnly SeatBoneNames As String() = {"seat_dside_f", "seat_pside_f", "seat_dside_r", "seat_pside_r"}

        Friend Sub New(model As Model, position As Vector3)
            MyBase.New(model, position, 1000)
        End Sub

        Friend Shared Function SeatBone(seat As Integer) As Integer
            Return seat + 2
        End Function

        Public Function GetPedOnSeat(seat As VehicleSeat) As Ped
            For Each e In Host.Entities.Values
                Dim p = TryCast(e, Ped)
                If p IsNot Nothing AndAlso p.CurrentVehicle Is Me AndAlso p.ParentBone = SeatBone(seat) Then Return p
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' This body and BreakDoor's are empty, so the vehicle is left unchanged; in
        ''' ScriptHookVDotNet the game smashes the window or breaks the door off.
        ''' </summary>
        Public Sub SmashWindow(window As VehicleWindow)
        End Sub

        Public Sub BreakDoor(door As Integer)
        End Sub

        Friend Overrides ReadOnly Property RestHeight As Single
            Get
                Return 0.5F
            End Get
        End Property

        Friend Overrides Function BoneOffset(index As Integer) As Vector3
            If index < 1 OrElse index > 4 Then Return Vector3.Zero
            Return New Vector3(If(index Mod 2 = 1, -0.5F, 0.5F), If(index > 2, -0.8F, 0.1F), 0.3F)
        End Function
    End Class

    Public Class Prop
        Inherits Entity

        Friend Sub New(model As Model, position As Vector3)
            MyBase.New(model, position, 1000)
        End Sub
    End Class

    Public NotInheritable Class Player
        Public ReadOnly Property Character As Ped
        Public ReadOnly Property Handle As Integer = 0
        Public Property WantedLevel As Integer
        Public Property CanControlCharacter As Boolean = True

        Friend Sub New(character As Ped)
            Me.Character = character
        End Sub
    End Class

    Public NotInheritable Class Tasks
        Private ReadOnly ped As Ped

        Friend Sub New(ped As Ped)
            Me.ped = ped
        End Sub

        Public Sub ClearAll()
            ped.Anims.Clear()
            ped.CombatTarget = Nothing
        End Sub

        ''' <summary>As in the game, also takes the ped out of its vehicle at once.</summary>
        Public Sub ClearAllImmediately()
            ClearAll()
            ped.LeaveVehicle()
        End Sub

        Public Sub ClearSecondary()
            ped.Anims.RemoveAll(Function(a) (a.Flags And 48) <> 0)
        End Sub

        Public Sub FightAgainst(target As Ped)
            ped.CombatTarget = target
        End Sub
    End Class

    Public Class Weapon
        Public ReadOnly Property Hash As WeaponHash
        Public Property Ammo As Integer

        Friend Sub New(hash As WeaponHash, ammo As Integer)
            Me.Hash = hash
            Me.Ammo = ammo
        End Sub

        ''' <summary>
        ''' Only a few hashes are known here, and every other weapon reports Pistol, melee and
        ''' rifles alike; ScriptHookVDotNet reads the group from the game.
        ''' </summary>
        Public ReadOnly Property Group As WeaponGroup
            Get
                Select Case Hash
                    Case WeaponHash.Unarmed : Return WeaponGroup.Unarmed
                    Case WeaponHash.Grenade, WeaponHash.Molotov, WeaponHash.StickyBomb, WeaponHash.ProximityMine : Return WeaponGroup.Thrown
                    Case Else : Return WeaponGroup.Pistol
                End Select
            End Get
        End Property
    End Class

    Public NotInheritable Class WeaponCollection
        Private ReadOnly owned As New Dictionary(Of WeaponHash, Weapon)
        Public ReadOnly Property Current As Weapon

        Friend Sub New()
            RemoveAll()
        End Sub

        ''' <summary>The weapon the ped has, or a new one it does not have.</summary>
        Default Public ReadOnly Property Item(hash As WeaponHash) As Weapon
            Get
                Dim w As Weapon = Nothing
                Return If(owned.TryGetValue(hash, w), w, New Weapon(hash, 0))
            End Get
        End Property

        Public Function Give(hash As WeaponHash, ammoCount As Integer, equipNow As Boolean, isAmmoLoaded As Boolean) As Weapon
            ' isAmmoLoaded is ignored here; ScriptHookVDotNet passes it on to the game's
            ' give-weapon native.
            Dim w = New Weapon(hash, ammoCount)
            owned(hash) = w
            If equipNow Then _Current = w
            Return w
        End Function

        Public Function [Select](weapon As Weapon) As Boolean
            If weapon Is Nothing OrElse Not owned.ContainsKey(weapon.Hash) Then Return False
            _Current = owned(weapon.Hash)
            Return True
        End Function

        Public Sub RemoveAll()
            owned.Clear()
            Give(WeaponHash.Unarmed, 0, True, True)
        End Sub
    End Class

    ''' <summary>A model by name; the kinds of vehicle are known for a few names.</summary>
    Public Structure Model
        Public ReadOnly Hash As Integer
        Friend ReadOnly Name As String
        Public ReadOnly IsPed, IsHelicopter, IsPlane, IsTrain, IsBike, IsBicycle, IsBoat As Boolean
        Private Shared ReadOnly Kinds As New Dictionary(Of String, String)
        Private Shared ReadOnly Dimensions As New Dictionary(Of String, Vector3) From {
            {"ped", New Vector3(0.8F, 0.6F, 1.9F)}, {"car", New Vector3(2, 4.6F, 1.4F)}, {"heli", New Vector3(3, 13, 4)},
            {"plane", New Vector3(12, 11, 4)}, {"bike", New Vector3(0.8F, 2.1F, 1.2F)}, {"bicycle", New Vector3(0.6F, 1.8F, 1.1F)},
            {"boat", New Vector3(3, 9, 2.5F)}, {"train", New Vector3(3, 17, 4.5F)}, {"prop", New Vector3(0.5F, 0.5F, 1)}}

        Shared Sub New()
            For Each group In "car:sultan heli:buzzard,maverick,frogger plane:lazer,cuban800,duster bike:bati,akuma,sanchez bicycle:bmx,cruiser,scorcher boat:jetmax,dinghy,seashark train:freight".Split(" "c)
                Dim parts = group.Split(":"c)
                For Each n In parts(1).Split(","c)
                    Kinds(n) = parts(0)
                Next
            Next
        End Sub

        Public Sub New(name As String)
            Me.New(Host.ToInt(Host.Joaat(name)), name.ToLowerInvariant())
        End Sub

        Private Sub New(hash As Integer, name As String)
            Me.Hash = hash
            Me.Name = If(name, "")
            Dim kind = Me.Kind
            IsPed = kind = "ped"
            IsHelicopter = kind = "heli"
            IsPlane = kind = "plane"
            IsTrain = kind = "train"
            IsBike = kind = "bike"
            IsBicycle = kind = "bicycle"
            IsBoat = kind = "boat"
        End Sub

        Friend ReadOnly Property Kind As String
            Get
                If Name Like "player_*" OrElse Name Like "?_[mfc]_*" Then Return "ped"
                Dim k As String = Nothing
                Return If(Name IsNot Nothing AndAlso Kinds.TryGetValue(Name, k), k, "prop")
            End Get
        End Property

        Friend ReadOnly Property IsHuman As Boolean
            Get
                Return IsPed AndAlso Not Name Like "a_c_*"
            End Get
        End Property

        Public Function GetDimensions() As Vector3
            ' The sizes are fixed for each kind of model, and any name not listed is a prop of 0.5
            ' × 0.5 × 1 m; ScriptHookVDotNet reads the model's real bounding box from the game.
            Return Dimensions(Kind)
        End Function
    End Structure

End Namespace
