Imports MemBiter

''' <summary>
''' Wraps one game entity by pool handle or by raw address. Every member reads at a fixed offset
''' from that address.
''' </summary>
Public Class CEntity
    Public ReadOnly Handle As Integer = 0
    Public ReadOnly Address As Integer = 0

    ''' <summary>
    ''' A positive handle wins, and the address is looked up from it. Otherwise vAddress is kept
    ''' as given and Handle stays 0.
    ''' </summary>
    Public Sub New(ByVal vHandle As Integer, Optional ByVal vAddress As Integer = 0)
        If vHandle > 0 Then
            Handle = vHandle
            ' Address is still 0 at this point, so getAddress takes the pool lookup. The
            ' result is stored in the read-only field and used by every later read.
            Address = getAddress()
        Else
            Address = vAddress
        End If
    End Sub

    ''' <summary>
    ''' The handle comes through ScriptHookDotNet's handle interface. The address is resolved
    ''' once here and never refreshed afterwards.
    ''' </summary>
    Public Sub New(ByVal c As GTA.Vehicle)
        Handle = CType(c, GTA.base.iHandleObject).Handle
        Address = getAddress()
    End Sub
    Public Sub New(ByVal p As GTA.Ped)
        Handle = CType(p, GTA.base.iHandleObject).Handle
        Address = getAddress()
    End Sub

    Public Sub New(ByVal o As GTA.Object)
        Handle = CType(o, GTA.base.iHandleObject).Handle
        Address = getAddress()
    End Sub

    Public ReadOnly Property ModelIndex() As Integer
        Get
            Return Functions.GetInt(EntityOffset.ModelID, getAddress()) 'CGameObject
        End Get
    End Property

    ''' <summary>
    ''' Used to set or get the maximum health for the Entity. This is used to set max armour, health. This can kill
    ''' peds or destroy vehicles by setting the value to 0. It can also set ped armour to any custom value larger
    ''' than default.
    ''' </summary>
    ''' <value>The value to set the max health or armour to. Any value under 0 will kill a ped or destroy a 
    ''' vehicle.</value>
    ''' <returns>The maximum health for the instance (same value as armour for Ped instances).</returns>
    Public Property Health() As Single
        Get
            Return Functions.GetFloat(EntityOffset.EntityHealth, getAddress()) 'CEntity
        End Get
        Set(ByVal value As Single)
            Functions.SetFloat(EntityOffset.EntityHealth, getAddress(), value) 'CEntity
        End Set
    End Property

    ''' <summary>
    ''' This is the last entity that the instance collided with. This can be used for instances of GTA.Entity, GTA.Ped
    ''' or GTA.Vehicle.
    ''' </summary>
    Public ReadOnly Property CollidedEntity() As Integer
        Get
            Return Functions.GetInt(EntityOffset.LastCollidedEntity, getAddress()) 'CPed
        End Get
    End Property

    ''' <summary>
    ''' This is the last entity which the instance damaged. This can be used for instances of GTA.Entity, GTA.Ped or
    ''' GTA.Vehicle.
    ''' </summary>
    Public ReadOnly Property DamagedEntity() As Integer
        Get
            Return Functions.GetInt(EntityOffset.LastDamagedEntity, getAddress()) 'CEntity
        End Get
    End Property

    ''' <summary>
    ''' This is the weapon hash of the last damaged weapon. This can be used for GTA.Entity instances, GTA.Ped 
    ''' instances and GTA.Vehicle instances.
    ''' </summary>
    Public ReadOnly Property DamagedWeapon() As GTA.Weapon
        Get
            Return Functions.GetInt(EntityOffset.LastDamagedWeapon, getAddress()) 'CEntity (Actually contains the memory to the address of the
            'last weapon that did damage, but since we know the hash is at offset &H10, I decided to store the hash
            'instead of the index).
        End Get
    End Property

    ''' <summary>
    ''' This is the last vector of the impact that this instance came into contact with. For a peds this would most 
    ''' likely be when the ped was shot, so you can spawn a blood particle at that location.
    ''' </summary>
    Public ReadOnly Property CollisionVector() As GTA.Vector3
        Get
            'Get each piece of the Vector3
            Dim Vect1 As Single = Functions.GetFloat(EntityOffset.LastDamageVectorX, getAddress()) 'CEntity
            Dim Vect2 As Single = Functions.GetFloat(EntityOffset.LastDamageVectorY, getAddress()) 'CEntity
            Dim Vect3 As Single = Functions.GetFloat(EntityOffset.LastDamageVectorZ, getAddress()) 'CEntity

            Return New GTA.Vector3(Vect1, Vect2, Vect3)
        End Get
    End Property

    ''' <summary>
    ''' This will get the integer value of the entity type, and return it as one of the EntityType values.
    '''                       Meaning               Byte Value
    '''    EntityType_Ped       -Pedestrian          (32 bit HEX)DD  (221)
    '''    EntityType_Vehicle   -Vehicle             (32 bit HEX)9D  (157)
    '''    EntityType_Object    -RegularDynamic      (32 bit HEX)1D  (29)
    '''    EntityType_Steerable -RegularStatic       (32 bit HEX)88  (136)
    '''    EntityType_Plant     -Tree                (32 bit HEX)5D  (93)
    '''    EntityType_None      -World               (32 bit HEX)4D  (77)
    ''' </summary>
    Public ReadOnly Property ClassType() As EntityType
        Get
            ' Only the single byte at &H28 is read and cast to EntityType. A byte not listed
            ' in the enum still comes back as its raw number, because VB enums accept any
            ' value of their underlying type.
            Return Functions.GetByte(EntityOffset.EntityType, getAddress()) 'Entity than Turf
        End Get
    End Property

    ''' <summary>
    ''' The caller picks the read width here, not the field. Reading a float offset through
    ''' getEntityInt returns its raw bits.
    ''' </summary>
    Public Function getEntityByte(Param As EntityOffset) As Byte
        Return Functions.GetByte(Param, getAddress())
    End Function

    Public Function getEntityInt(Param As EntityOffset) As Integer
        Return Functions.GetInt(Param, getAddress()) 'Entity
    End Function

    Public Function getEntityFloat(Param As EntityOffset) As Single
        Return Functions.GetFloat(Param, getAddress()) 'Entity
    End Function

    ''' <summary>
    ''' A cached address above 0 is returned as is. Zero or less means unresolved, so the pool
    ''' is searched by Handle on every call.
    ''' </summary>
    Private Function getAddress() As Integer
        If Address > 0 Then
            Return Address
        Else
            Return Functions.GetAddressOfItemInPool(22812592, Handle)
        End If
    End Function

    ''' <summary>
    ''' These values must equal the raw type bytes stored at EntityOffset.EntityType, because
    ''' ClassType casts the byte straight to this enum.
    ''' </summary>
    Public Enum EntityType
        Pedestrian = &HDD
        Vehicle = &H9D
        DynamicObject = &H1D
        StaticObject = &H88
        Tree = &H5D
        World = &H4D
    End Enum

    ''' <summary>
    ''' All offsets are relative to the address from getAddress. CHandlingData reads ModelID as
    ''' a single byte.
    ''' </summary>
    Enum EntityOffset
        'int's
        EntityType = &H28
        ModelID = &H2E
        LastDamageVectorX = &H190    '- in game units (?)
        LastDamageVectorY = &H194    '- in game units (?)
        LastDamageVectorZ = &H198    '- in game units (?)
        HasCollidedWithAnything = &H150    '- 0 or 1
        LastCollidedEntity = &H154    '- if not 0, pointer to entity
        LastDamagedEntity = &H1E4    '- counterpart to HasCollidedWithAnything
        LastDamagedWeapon = &H1EC    '- HashKey
        EntityHealth = &H1F0
    End Enum
End Class
