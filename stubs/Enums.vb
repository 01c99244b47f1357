' Part of the stand-in of the game's scripting host (not the real host): enumerations.
Namespace GTA

    Public Enum BlipColor
        White = 0
        Red = 1
        Blue = 3
    End Enum

    ' Bone ids as the game numbers them (the code also passes some as plain numbers).
    Public Enum Bone
        SKEL_Pelvis = 11816
        SKEL_L_Thigh = 58271
        SKEL_L_Calf = 63931
        SKEL_L_Foot = 14201
        SKEL_R_Thigh = 51826
        SKEL_R_Calf = 36864
        SKEL_R_Foot = 52301
        MH_R_Knee = 16335
        SKEL_Spine0 = 23553
        SKEL_Spine3 = 24818
        SKEL_L_UpperArm = 45509
        SKEL_L_Forearm = 61163
        SKEL_L_Hand = 18905
        SKEL_R_UpperArm = 40269
        SKEL_R_Forearm = 28252
        SKEL_R_Hand = 57005
        SKEL_Head = 31086
    End Enum

    Public Enum CameraShake
        SmallExplosion = 1
        SkyDiving = 8
    End Enum

    <Flags> Public Enum IntersectOptions
        Everything = -1
        Map = 1
    End Enum

    Public Enum MarkerType
        UpsideDownCone = 0
    End Enum

    Public Enum VehicleDoor
        FrontLeftDoor = 0
        FrontRightDoor = 1
        BackLeftDoor = 2
        BackRightDoor = 3
        Hood = 4
        Trunk = 5
    End Enum

    Public Enum VehicleSeat
        Driver = -1
    End Enum

    Public Enum VehicleWindow
        FrontLeftWindow = 0
        FrontRightWindow = 1
        BackLeftWindow = 2
        BackRightWindow = 3
    End Enum

    Public Enum WeaponHash As UInteger
        Unarmed = &HA2719263UI
        Railgun = &H6D544C99UI
    End Enum

End Namespace
