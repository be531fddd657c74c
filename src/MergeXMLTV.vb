' Merges several XMLTV listing files into one destination file, steered by a config file that maps
' each source channel to an action and a replacement id and name. Main loads or creates the
' config, then passes each source file to ProcessSourceXMLTV. That method fills two shared
' collector elements with rewritten channel and programme nodes and adds config entries for
' channels it has not seen before. Main then copies all collected channels, followed by all
' programmes, into the destination document and saves both files. The config must be read before
' any source is processed, because every lookup runs against it.
Option Strict Off
Option Explicit On

Imports System
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.ComponentModel
Imports VB = Microsoft.VisualBasic

Module MergeXMLTV

    Dim _sConfigFile As String
    Dim _sDestinationFile As String
    ''' <summary>
    ''' Holds the channel mapping: it is loaded or created by ReadConfigFile, gains a Copy entry for
    ''' each newly seen channel, and is saved back at the end of Main so the new entries can be
    ''' edited for the next run.
    ''' </summary>
    Private _xmlConfigFile As New XmlDocument()
    Private _xmlDestinationFile As New XmlDocument()
    ''' <summary>
    ''' Scratch document that owns every copied source node, so those nodes can be edited and
    ''' appended to the collectors without touching the source documents.
    ''' </summary>
    Private _xmlWorkDoc As New XmlDocument
    ''' <summary>
    ''' The two collectors are detached elements of the work document, so channels and programmes
    ''' from all sources stay apart and the output can list every channel before any programme.
    ''' </summary>
    Private _xmlChannelNodes As XmlElement = _xmlWorkDoc.CreateElement("tv")
    Private _xmlProgrammeNodes As XmlElement = _xmlWorkDoc.CreateElement("tv")

    Sub Main(ByVal args() As String)
        Dim tmpelem As XmlElement

        Try
            'params : mergexmltv.exe <Configfile> <DestinationXMLTVfile> <SourceXMLTVfile(s)>
            ' - Create XML Configfile if it doesn't exist
            ' - Check if sourcefiles are in config file
            ' - Add new sourcefiles to config file
            ' - Process Sourcefiles
            ' - Generate Destination XML file

            If args.Length < 2 Then
                ' With fewer than two arguments only this text is printed and nothing is read or
                ' written; with exactly two, the config is still loaded or created and an empty
                ' destination is saved.
                Console.WriteLine("MergeXMLTV V0.2 Beta, (c) 2011, Example Media bvba")
                Console.WriteLine("Author : Jane Doe, jane.doe@tvtools.example")
                Console.WriteLine("Usage  : MergeXMLTV configfile destinationfile sourcefile1 [sourcefile2 sourcefile3.....]")
                Console.WriteLine("configfile will be automatically created")
                Console.WriteLine("This is free software, hence without any guarantees. Use at your own risk!")
                Return
            End If

            Dim iCounter As Integer

            ' Create base structure of destionation file
            _xmlDestinationFile.LoadXml(
                        "<?xml version=""1.0"" encoding=""iso-8859-1""?>" & vbCrLf &
                    "<tv source-info-name=""Example Media"" generator-info-name=""MergeXMLTV, Jane Doe, (c) 2011 - Example Media bvba"" generator-info-url=""www.tvtools.example"">" & vbCrLf &
                    "</tv>")


            ' Arguments are handled in order, so the config is loaded before any source file. On a
            ' first run the source order also decides which channel keeps a plain replace-id and
            ' which gets a numeric suffix.
            For Each strpar In args
                iCounter += 1
                Select Case iCounter
                    Case 1 'Config file
                        _sConfigFile = strpar
                        ReadConfigFile()
                    Case 2 'Destination XML file
                        _sDestinationFile = strpar
                    Case Else 'All other's will be sourcefiles
                        ProcessSourceXMLTV(strpar)
                End Select
            Next

            ' ImportNode copies each node into the destination, since a node can only be appended
            ' to the document that owns it.
            For Each elemChannel As XmlElement In _xmlChannelNodes.ChildNodes
                tmpelem = _xmlDestinationFile.ImportNode(elemChannel, True)
                _xmlDestinationFile.DocumentElement.AppendChild(tmpelem)
            Next

            For Each elemProgramme As XmlElement In _xmlProgrammeNodes.ChildNodes
                tmpelem = _xmlDestinationFile.ImportNode(elemProgramme, True)
                _xmlDestinationFile.DocumentElement.AppendChild(tmpelem)
            Next

            _xmlDestinationFile.Save(_sDestinationFile)
            ' The config is saved after the destination, so entries added during this run persist
            ' even when nothing in them was changed.
            _xmlConfigFile.Save(_sConfigFile)

        Catch ex As Exception
            ' Any failure, such as an unreadable file, is only printed to the console, and
            ' whatever was not yet saved is not written.
            If ex.InnerException Is Nothing Then
                Console.WriteLine("Exception:" & vbLf & ex.Message & vbLf & "StackTrace:" & vbLf & ex.StackTrace & vbLf)
            Else
                Console.WriteLine("Exception:" & vbLf & ex.Message & vbLf & "InnerException:" & vbLf & ex.InnerException.Message & vbLf & "StackTrace:" & vbLf & ex.StackTrace & vbLf)
            End If
        End Try

    End Sub

    Sub ProcessSourceXMLTV(ByVal sSourceFile As String)

        Dim xmlSourceFile As New XmlDocument
        Dim tmpNode As XmlNode
        Dim tmpAttrib As XmlAttribute
        Dim tmpElem As XmlElement
        Dim sID As String

        ' A source path that does not exist is skipped without any message.
        If System.IO.File.Exists(sSourceFile) Then
            xmlSourceFile.Load(sSourceFile)

            ' Only element children of the root are visited, and their names are matched
            ' case-insensitively.
            For Each elemChild As XmlElement In xmlSourceFile.DocumentElement.SelectNodes("*")
                Select Case elemChild.Name.ToLower
                    Case "channel"
                        tmpElem = _xmlWorkDoc.ImportNode(elemChild, True)
                        ' A config entry is keyed on the channel id together with the source path
                        ' exactly as given on the command line, so the same file named by a
                        ' different path string gets separate entries.
                        tmpNode = _xmlConfigFile.SelectSingleNode("/config/channel[@id=" & XPathLiteral(tmpElem.GetAttribute("id")) & " and @file=" & XPathLiteral(sSourceFile) & "]")
                        ' A first-seen channel gets action Copy and a replace-name equal to its
                        ' display-name, so by default it is copied unchanged apart from a possibly
                        ' suffixed id.
                        If tmpNode Is Nothing Then
                            'Add element to xmlconfig
                            tmpNode = _xmlConfigFile.CreateElement("channel")
                            tmpAttrib = _xmlConfigFile.CreateAttribute("action")
                            tmpAttrib.Value = "Copy"
                            tmpNode.Attributes.Append(tmpAttrib)

                            Dim iCounter As Integer
                            Dim tmpDisplayElem As XmlElement
                            iCounter = 0
                            ' Example: three display-name children give display-name and
                            ' replace-name, both set to the first text, plus display-name2 and
                            ' display-name3 for the others.
                            For Each tmpDisplayElem In elemChild.SelectNodes("display-name")
                                iCounter += 1
                                Select Case iCounter
                                    Case 1
                                        tmpAttrib = _xmlConfigFile.CreateAttribute("display-name")
                                        tmpAttrib.Value = tmpDisplayElem.InnerText
                                        tmpNode.Attributes.Append(tmpAttrib)
                                        tmpAttrib = _xmlConfigFile.CreateAttribute("replace-name")
                                        tmpAttrib.Value = tmpDisplayElem.InnerText
                                        tmpNode.Attributes.Append(tmpAttrib)
                                    Case Else
                                        tmpAttrib = _xmlConfigFile.CreateAttribute("display-name" & iCounter.ToString.Trim)
                                        tmpAttrib.Value = tmpDisplayElem.InnerText
                                        tmpNode.Attributes.Append(tmpAttrib)
                                End Select
                            Next

                            tmpAttrib = _xmlConfigFile.CreateAttribute("id")
                            tmpAttrib.Value = elemChild.GetAttribute("id")
                            tmpNode.Attributes.Append(tmpAttrib)
                            iCounter = 1
                            sID = elemChild.GetAttribute("id")
                            ' The new entry is not appended yet, so this loop never matches
                            ' itself. A replace-id already handed out, in any file, counts as
                            ' taken. Example: if "bbc1" is already given, replace-id becomes
                            ' "bbc1_2", or "bbc1_3" if "bbc1_2" is also taken.
                            While _xmlConfigFile.SelectSingleNode("/config/channel[@replace-id=" & XPathLiteral(sID) & "]") IsNot Nothing
                                iCounter += 1
                                sID = elemChild.GetAttribute("id") & "_" & iCounter.ToString.Trim
                            End While
                            tmpAttrib = _xmlConfigFile.CreateAttribute("replace-id")
                            tmpAttrib.Value = sID
                            tmpNode.Attributes.Append(tmpAttrib)
                            tmpAttrib = _xmlConfigFile.CreateAttribute("file")
                            tmpAttrib.Value = sSourceFile
                            tmpNode.Attributes.Append(tmpAttrib)
                            _xmlConfigFile.DocumentElement.AppendChild(tmpNode)
                        End If

                        ' The action is compared in lower case, so Copy and COPY both match. Only
                        ' Copy channels are written; for Merge only the programmes are kept, under
                        ' the replace-id, and Ignore drops both.
                        Select Case tmpNode.Attributes.GetNamedItem("action").Value.ToLower
                            Case "copy"
                                tmpElem.SetAttribute("id", tmpNode.Attributes.GetNamedItem("replace-id").Value)
                                ' This whole piece of code can be put in comment if the replace of the display-name is not wanted.
                                If tmpNode.Attributes.GetNamedItem("display-name").Value <> tmpNode.Attributes.GetNamedItem("replace-name").Value Then
                                    Dim tmpElement As XmlNode
                                    ' When replace-name was edited, the first child node is copied
                                    ' before RemoveAll clears all children and attributes, its
                                    ' text is set to replace-name, and id is added back because
                                    ' RemoveAll dropped it; all other children are lost.
                                    tmpElement = _xmlWorkDoc.ImportNode(tmpElem.ChildNodes(0), True)
                                    tmpElem.RemoveAll()
                                    tmpAttrib = _xmlWorkDoc.CreateAttribute("id")
                                    tmpAttrib.Value = tmpNode.Attributes.GetNamedItem("replace-id").Value
                                    tmpElem.Attributes.Append(tmpAttrib)
                                    tmpElement.InnerText = tmpNode.Attributes.GetNamedItem("replace-name").Value
                                    tmpElem.AppendChild(tmpElement)

                                End If
                                _xmlChannelNodes.AppendChild(tmpElem)
                        End Select

                    Case "programme"
                        tmpElem = _xmlWorkDoc.ImportNode(elemChild, True)
                        ' A programme is looked up by its channel attribute within the same file.
                        ' If no entry exists yet, for example because the programme comes before
                        ' its channel element on a first run, the programme is dropped.
                        tmpNode = _xmlConfigFile.SelectSingleNode("/config/channel[@id=" & XPathLiteral(tmpElem.GetAttribute("channel")) & " and @file=" & XPathLiteral(sSourceFile) & "]")
                        If tmpNode IsNot Nothing Then
                            Select Case tmpNode.Attributes.GetNamedItem("action").Value.ToLower
                                ' Both Copy and Merge keep the programme under the entry's
                                ' replace-id. A Merge entry whose replace-id matches another
                                ' channel's places its programmes under that channel.
                                Case "copy", "merge"
                                    tmpElem.SetAttribute("channel", tmpNode.Attributes.GetNamedItem("replace-id").Value)
                                    _xmlProgrammeNodes.AppendChild(tmpElem)
                            End Select
                        End If
                End Select
            Next
        End If

        'Destroy XmlDocument
        xmlSourceFile = Nothing

    End Sub

    ''' <summary>
    ''' Quotes a value for an XPath expression. XPath strings have no escape character, so the value
    ''' is joined with concat() and each apostrophe is given in double quotes.
    ''' </summary>
    Function XPathLiteral(ByVal sValue As String) As String
        ' Example: a'b becomes concat('', 'a', "'", 'b'). The leading empty string keeps at least
        ' two arguments, which concat requires even when the value holds no apostrophe.
        Return "concat('', '" & sValue.Replace("'", "', ""'"", '") & "')"
    End Function

    ''' <summary>
    ''' An existing config file is loaded as it is. A new one gets an explanatory comment and an
    ''' empty config root, which the channel queries and appends in ProcessSourceXMLTV rely on.
    ''' </summary>
    Sub ReadConfigFile()
        If System.IO.File.Exists(_sConfigFile) Then
            _xmlConfigFile.Load(_sConfigFile)
        Else
            _xmlConfigFile.LoadXml(
                        "<?xml version=""1.0"" encoding=""iso-8859-1""?>" & vbCrLf &
                        "<!--" & vbCrLf &
                        "If you want another name in the destination file, then fill in the replace-name attribute." & vbCrLf &
                        "When there are multiple display-name attributes and the replace-name does not equal display-name only one display-name will be copied." & vbCrLf &
                        "The same counts for id, you can replace that in the destination file by filling the replace-id attribute." & vbCrLf &
                        "Valid values for the action attribute are Copy, Ignore and Merge" & vbCrLf &
                        "When using Merge as action, make sure you fill the replace-id with the same sting as the replace-id of the channel you want to merge with!" & vbCrLf &
                        "Have fun!!!" & vbCrLf &
                        "-->" & vbCrLf &
                        "<config Description=""MergeXMLTV Config File"" Author=""Jane Doe"" url=""www.tvtools.example"" Mail=""jane.doe@tvtools.example"">" & vbCrLf &
                        "</config>")
        End If
    End Sub

End Module
