''' <summary>
''' Empty reply contract. Any DataMember added here must be known to both sides.
''' </summary>
<Serializable()> _
<System.Runtime.InteropServices.ComVisible(False)> _
<System.Runtime.Serialization.DataContract()> _
Public Class SendMessageResponse
End Class
