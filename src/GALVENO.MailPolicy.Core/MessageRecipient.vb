''' <summary>
''' Bundles one recipient's address item, AddressLocation, message direction and optional directory
''' object into a mutable value serializable by data contract. Equality and emptiness look only at
''' the address.
''' </summary>
<Serializable>
<System.Runtime.Serialization.DataContract>
Public Class MessageRecipient
    <System.Runtime.Serialization.DataMember>
    Private _direction As MessageDirection
    <System.Runtime.Serialization.DataMember>
    Private _address As IAddressItem
    <System.Runtime.Serialization.DataMember>
    Private _addressLocation As AddressLocation
    <System.Runtime.Serialization.DataMember>
    Private _adObject As GALVENO.MailPolicy.Core.ActiveDirectory.ADObject
    ''' <summary>
    ''' A sentinel built from AddressItem.Empty, Local, Unknown and no directory object. It is a
    ''' writable shared field, so IsEmpty checks against whatever it currently holds.
    ''' </summary>
    Public Shared Empty As New MessageRecipient(AddressItem.Empty, AddressLocation.Local, MessageDirection.Unknown, Nothing)

    Public Sub New(address As IAddressItem, recipientLocation As AddressLocation, direction As MessageDirection, adObject as GALVENO.MailPolicy.Core.ActiveDirectory.ADObject)
        Me._direction = direction
        Me._address = address
        Me._addressLocation = recipientLocation
        Me._adObject = adObject
    End Sub

    Public Property Address As IAddressItem
        Set(value As IAddressItem)
            _address = value
        End Set
        Get
            Return _address
        End Get
    End Property

    Public Property Location As AddressLocation
        Set(value As AddressLocation)
            Me._addressLocation = value
        End Set
        Get
            Return _addressLocation
        End Get
    End Property

    Public Property Direction As MessageDirection
        Set(value As MessageDirection)
            Me._direction = value
        End Set
        Get
            Return Me._direction
        End Get
    End Property

    Public Property AdObject As GALVENO.MailPolicy.Core.ActiveDirectory.ADObject
        Set(value As GALVENO.MailPolicy.Core.ActiveDirectory.ADObject)
            Me._adObject = value
        End Set
        Get
            Return Me._adObject
        End Get
    End Property

    ''' <summary>
    ''' True when the address equals Empty's address, whatever the other fields hold. It is declared
    ''' without a return type, so the Boolean comes back as Object.
    ''' </summary>
    Public Function IsEmpty()
        Return Me.Equals(Empty)
    End Function

    ''' <summary>
    ''' Uses the address item's own Equals. A Nothing argument or an object of another type gives
    ''' False, while a Nothing Address on this instance throws.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj Is MailPolicy.Core.MessageRecipient Then
            Return Me.Address.Equals(DirectCast(obj, MessageRecipient).Address)
        End If
        Return False
    End Function
End Class
