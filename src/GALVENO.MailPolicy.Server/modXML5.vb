' Stores one settings location as the SettingsLocation attribute of an Option element under an
' Optionen root, and reads it back from the same file. The writer replaces the file with an
' indented UTF-16 document. The reader scans elements until it meets that attribute and returns
' its value, or an empty string if none is found. Both sides must keep the same element and
' attribute names.
Imports System.Xml
Imports GALVENO.MailPolicy.Server.modErrorHandler

Module modXML5

    ''' <summary>
    ''' Both methods take a parameter with this same name, which shadows it, so neither reads this
    ''' field.
    ''' </summary>
    Public IniFile As String

    Public Sub MPSettingsPathXMLWriter(ByVal IniFile As String, ByVal sSettingslocation As String)
        Dim xmlWriter As XmlTextWriter = Nothing
        Try
            Dim objUnicodeEncoding As System.Text.UnicodeEncoding = New System.Text.UnicodeEncoding

            ' Creates or overwrites the file at IniFile, encoded as UTF-16 through
            ' UnicodeEncoding.
            xmlWriter = New XmlTextWriter(IniFile, objUnicodeEncoding)
            ' XML-Writer Intention
            With xmlWriter
                .Formatting = Formatting.Indented
                .Indentation = 4
                ' Startelement > Beginn Dokument
                .WriteStartDocument()
                ' Root-Element starten "Optionen"
                .WriteStartElement("Optionen")
                ' Element "Option"
                .WriteStartElement("Option")
                ' Attribut "SettingsLocation" , Wert sSettingslocation
                .WriteAttributeString("SettingsLocation", sSettingslocation)
                ' Element "Option" (geöffneten Tag) schleißen
                .WriteEndElement()
                ' Root-Element "Optionen" schleißen
                .WriteEndElement()
                ' Dokument schleißen
                .Close()
            End With
        Catch ex As Exception
            ' Closes the half-written file so its handle is released, and swallows any error from
            ' closing so the original failure still surfaces.
            If xmlWriter IsNot Nothing Then
                Try
                    xmlWriter.Close()
                Catch
                End Try
            End If
            ' Only the message is kept, so the original exception type and stack trace are not
            ' passed on.
            Throw New Exception(ex.Message)
        End Try
    End Sub

    Public Function MPSettingsPathXMLReader(ByVal IniFile As String) As String

        Dim xmlr As XmlReader
        ' A missing or unreadable file raises its error at the first Read, not here, and it
        ' propagates after Finally runs.
        xmlr = New XmlTextReader(IniFile) With {.XmlResolver = Nothing}

        Dim elem As String
        Dim feldname As String
        Dim feldwert As String

        ' Lesen des XML-Dokumentes - Übergabe des Filenamens und die dazugehörende XML-Baumstruktur
        Try
        While (xmlr.Read())
            ' Elementtyp lesen
            Select Case xmlr.NodeType
                Case XmlNodeType.Element
                    elem = xmlr.Name

                    If xmlr.AttributeCount > 0 Then
                        ' Wenn Attribut vorhanden, innerhalb von Element alle Attribute des Elementes lesen und ausgeben
                        While (xmlr.MoveToNextAttribute())
                            ' Prints every attribute visited, including ones that do not match.
                            Console.WriteLine("Feldname: " & xmlr.Name & " -> Feldwert: " & xmlr.Value)
                            feldname = xmlr.Name
                            feldwert = xmlr.Value
                            ' The element name is matched case-insensitively, but the attribute
                            ' name is case-sensitive, so <OPTION SettingsLocation="x"> returns "x"
                            ' while settingslocation would be skipped.
                            Select Case elem.ToLower()
                                Case "option"
                                    Select Case feldname
                                        Case "SettingsLocation"
                                            Try
                                                MPSettingsPathXMLReader = System.Convert.ToString(feldwert)
                                            Catch ex As Exception
                                                MPSettingsPathXMLReader = String.Empty
                                            End Try
                                            ' The first match wins, and later Option elements are
                                            ' never read.
                                            xmlr.Close()
                                            Exit Function
                                        Case Else

                                    End Select
                                Case Else
                            End Select
                        End While
                    End If
                Case XmlNodeType.Text
                Case XmlNodeType.Comment
            End Select
        End While
        Finally
            xmlr.Close()
        End Try
        xmlr = Nothing

        ' Reached only when no matching attribute exists in the document.
        MPSettingsPathXMLReader = String.Empty

    End Function

End Module
