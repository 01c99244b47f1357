' Part of the stand-in of the game's scripting host (not the real host): enumerations.
Namespace GTA

    Public Enum BlipColor
        White = 0
        Red = 1
        Green = 2
        Blue = 3
        Yellow = 5
    End Enum

    ' Bone ids as the game numbers them (the code also passes some as plain numbers).
    Public Enum Bone
        SKEL_ROOT = 0
        SKEL_Pelvis = 11816
        SKEL_L_Thigh = 58271
        SKEL_L_Calf = 63931
        SKEL_L_Foot = 14201
        SKEL_R_Thigh = 51826
        SKEL_R_Calf = 36864
        SKEL_R_Foot = 52301
        MH_L_Knee = 46078
        MH_R_Knee = 16335
        SKEL_Spine_Root = 57597
        SKEL_Spine0 = 23553
        SKEL_Spine1 = 24816
        SKEL_Spine2 = 24817
        SKEL_Spine3 = 24818
        SKEL_L_Clavicle = 64729
        SKEL_L_UpperArm = 45509
        SKEL_L_Forearm = 61163
        SKEL_L_Hand = 18905
        SKEL_R_Clavicle = 10706
        SKEL_R_UpperArm = 40269
        SKEL_R_Forearm = 28252
        SKEL_R_Hand = 57005
        SKEL_Neck_1 = 39317
        SKEL_Head = 31086
        IK_Head = 12844
        IK_L_Hand = 36029
        IK_R_Hand = 6286
    End Enum

    Public Enum CameraShake
        Hand = 0
        SmallExplosion = 1
        MediumExplosion = 2
        LargeExplosion = 3
        Jolt = 4
        Vibrate = 5
        RoadVibration = 6
        Drunk = 7
        SkyDiving = 8
        FamilyDrugTrip = 9
        DeathFail = 10
    End Enum

    <Flags> Public Enum IntersectOptions
        Everything = -1
        Map = 1
        MissionEntities = 2
        Peds1 = 12
        Objects = 16
        Unk1 = 32
        Unk2 = 64
        Unk3 = 128
        Vegetation = 256
        Unk4 = 512
    End Enum

    Public Enum MarkerType
        UpsideDownCone = 0
        VerticalCylinder = 1
        ThickChevronUp = 2
        ThinChevronUp = 3
        CheckeredFlagRect = 4
        ChevronUpx1 = 20
        HorizontalCircleFat = 23
        DebugSphere = 28
    End Enum

    Public Enum VehicleColor
        MetallicBlack = 0
        MetallicGraphiteBlack = 1
        MetallicSilver = 4
        MetallicRed = 27
        MetallicBlue = 64
        MetallicWhite = 111
        MatteBlack = 12
        PureWhite = 134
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
        None = -3
        Any = -2
        Driver = -1
        Passenger = 0
        LeftFront = -1
        RightFront = 0
        LeftRear = 1
        RightRear = 2
    End Enum

    Public Enum VehicleWindow
        FrontLeftWindow = 0
        FrontRightWindow = 1
        BackLeftWindow = 2
        BackRightWindow = 3
    End Enum

    Public Enum WeaponHash As UInteger
        Unarmed = &HA2719263UI
        Pistol = &H1B06D571UI
        CombatPistol = &H5EF9FEC4UI
        SMG = &H2BE6766BUI
        CarbineRifle = &H83BF0278UI
        PumpShotgun = &H1D073A89UI
        RPG = &HB1CA77B1UI
        Railgun = &H6D544C99UI
        StunGun = &H3656C8C1UI
    End Enum

End Namespace
