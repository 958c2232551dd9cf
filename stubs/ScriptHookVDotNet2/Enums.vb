' Stands in for the game (ScriptHookVDotNet v2 API) so the script builds and runs here; no part of the script.
' Values are the game's (see shared GTA-FACTS.md).
Namespace GTA

    Public Enum Bone As Integer
        SKEL_ROOT = 0
        RB_L_ArmRoll = 5232
        SKEL_L_Foot = 14201
        SKEL_L_Hand = 18905
        SKEL_Spine1 = 24816
        SKEL_R_Forearm = 28252
        SKEL_Head = 31086
        SKEL_R_Calf = 36864
        RB_R_ArmRoll = 37119
        SKEL_R_UpperArm = 40269
        RB_R_ForeArmRoll = 43810
        SKEL_L_UpperArm = 45509
        SKEL_R_Foot = 52301
        SKEL_R_Hand = 57005
        SKEL_L_Forearm = 61163
        SKEL_L_Calf = 63931
    End Enum

    Public Enum WeaponHash As UInteger
        Unarmed = &HA2719263UI
        Pistol = &H1B06D571UI
        Grenade = &H93E220BDUI
        Molotov = &H24B17070UI
        StickyBomb = &H2C3731D9UI
        ProximityMine = &HAB564B93UI
    End Enum

    Public Enum WeaponGroup As UInteger
        Unarmed = &HA00FC1E4UI
        Melee = &HD49321D4UI
        Pistol = &H18D5FA97UI
        PetrolCan = &H5F1BE07CUI
        Thrown = &H5C4C5883UI
    End Enum

    ''' <summary>Shape-test flags: 1 map, 2 vehicles, 4 and 8 peds, 16 objects.</summary>
    Public Enum IntersectOptions As Integer
        Everything = -1
        Map = 1
        Mission_Entities = 2
        Peds1 = 12
    End Enum

    Public Enum MarkerType As Integer
        UpsideDownCone = 0
    End Enum

    Public Enum CameraShake As Integer
        LargeExplosion = 3
    End Enum

    Public Enum VehicleSeat As Integer
        Driver = -1
        Passenger = 0
    End Enum

    Public Enum VehicleWindow As Integer
        FrontLeftWindow = 0
    End Enum

    Public Enum Relationship As Integer
        Neutral = 3
        Dislike = 4
        Hate = 5
    End Enum

End Namespace
