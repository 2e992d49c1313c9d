''' <summary>
''' Empty serializable data contract returned when a processing run is ended.
''' </summary>
<Serializable()> _
<System.Runtime.InteropServices.ComVisible(False)> _
<System.Runtime.Serialization.DataContract()> _
Public Class EndMessageProcessResponse
End Class
