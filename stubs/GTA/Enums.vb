' Stand-in for the game's script hook (namespace GTA): the enums, with the member names as the script mod spells them.
Namespace GTA

    <Flags>
    Public Enum AnimationFlags
        None = 0
        Unknown01 = 1
        Unknown05 = 16
        ''' <summary>
        ''' Only the weapons the script needs are listed here, numbered 0 onward by position, unlike
        ''' the hook's Weapon enum, whose values are the game's weapon ids and which has many more
        ''' members.
        ''' </summary>
        StayInEndFrame = 4096
    End Enum

    Public Enum BlipColor
        Red
        Orange
        Green
    End Enum

    Public Enum BlipDisplay
        ArrowAndMap
        MapOnly
    End Enum

    Public Enum BlipIcon
        Standard
        VehicleGetawayCar
    End Enum

    ''' <summary>Bones of a ped; the script also passes bone numbers (13984, 1203, 13985, 417) straight to natives.</summary>
    Public Enum Bone
        Root = 0
        Pelvis = 417
        Spine1 = 1203
        Spine2 = 13984
        Spine3 = 13985
        Head = 1205
    End Enum

    Public Enum ExplosionType
        Rocket
    End Enum

    Public Enum GameEpisode
        GTAIV
        TLAD
        TBOGT
    End Enum

    Public Enum GameKey
        MoveForward
        MoveBackward
        MoveLeft
        MoveRight
        LookBehind
        Attack
        Aim
        Cover
    End Enum

    Public Enum Gender
        Male
        Female
    End Enum

    Public Enum GroundType
        Closest
    End Enum

    Public Enum PedType
        Player
        CivMale
        CivFemale
        Cop
    End Enum

    Public Enum Relationship
        Respect
        Hate
    End Enum

    Public Enum RelationshipGroup
        Player
        Civillian_Male
        Civillian_Female
        Cop
        Criminal
    End Enum

    Public Enum Weapon
        Unarmed
        SMG_MP5
        SMG_Uzi
        Rifle_AK47
        Rifle_M4
        Heavy_RocketLauncher
        Shotgun_Baretta
        Episodic_2
        Episodic_6
        Episodic_10
        Episodic_11
    End Enum

    Public Enum WeaponSlot
        Unarmed
        Melee
        Thrown
        Heavy
        Sniper
        Shotgun
        Rifle
        SMG
    End Enum

End Namespace
