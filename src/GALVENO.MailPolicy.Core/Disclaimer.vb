' Holds one disclaimer's settings as a serializable data object: separate HTML, plain-text and RTF
' bodies, matching variable and replacement-target strings, a position that starts at Bottom, and
' a few flags. Every property is a DataMember, and Id is written as an XML attribute.
Imports System.CodeDom.Compiler
Imports System.Collections.Generic

<Serializable()>
<Runtime.Serialization.DataContract()>
Public Class Disclaimer
    Implements ICloneable

    Sub New()

    End Sub

    <Runtime.Serialization.DataMember()>
    <Xml.Serialization.XmlAttribute("Id")> Public Property Id As String = Guid.NewGuid().ToString

    ''' <summary>
    ''' String settings start as String.Empty rather than Nothing.
    ''' </summary>
    <Runtime.Serialization.DataMember()> Public Property HtmlDisclaimer As String = String.Empty
    <Runtime.Serialization.DataMember()> Public Property TextDisclaimer As String = String.Empty
    <Runtime.Serialization.DataMember()> Public Property RtfDisclaimer As String = String.Empty

    <Runtime.Serialization.DataMember()> Public Property HtmlVariables As String = String.Empty
    <Runtime.Serialization.DataMember()> Public Property TextVariables As String = String.Empty
    <Runtime.Serialization.DataMember()> Public Property RtfVariables As String = String.Empty

    <Runtime.Serialization.DataMember()> Public Property Position As DisclaimerPosition = DisclaimerPosition.Bottom

    <Runtime.Serialization.DataMember()> Public Property TextToReplace As String = String.Empty
    <Runtime.Serialization.DataMember()> Public Property HtmlToReplace As String = String.Empty
    <Runtime.Serialization.DataMember()> Public Property RtfToReplace As String = String.Empty
    <Runtime.Serialization.DataMember()> Public Property AddAboveLine As Boolean = False
    <Runtime.Serialization.DataMember()> Public Property HeaderName As String = String.Empty
    <Runtime.Serialization.DataMember()> Public Property UseDelegateSender As Boolean = False

    ''' <summary>
    ''' Starts as an empty list rather than Nothing.
    ''' </summary>
    <Runtime.Serialization.DataMember()> Public Property Action_DefReplaceByMemberOrOU As List(Of String) = New List(Of String)

    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Returns whatever Helper.DeepClone builds from this instance, typed as Object for
        ' ICloneable, so callers cast it back to Disclaimer.
        Return Helper.DeepClone(Me)
    End Function
End Class
