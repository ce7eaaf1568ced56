' Buffers polling events in an in-memory XML document and, when a batch ends, writes that document
' as a UTF-8 file into a PolEvt subfolder of a configured local folder. Callers pass the same
' XmlDocument reference back on each call. The first call, made with Nothing, creates a NewTrn
' root, each later call appends one POL element, and a final call with oEndBatch set writes the
' buffer to disk. SaveLocalFolder has to run before that final call, because the folder path is
' read from the shared localFolder field.
Option Strict Off
Option Explicit On
Imports System.Xml
Imports System.IO
Imports System.Text
Module BackupXML
    ''' <summary>
    ''' This value is joined directly onto "PolEvt", so it needs a trailing path separator. If it is
    ''' never set, it acts as an empty string and the path becomes relative to the current
    ''' directory.
    ''' </summary>
    Public localFolder As String
    Public Sub SaveLocalFolder(ByVal value As String)
        localFolder = value
    End Sub
    Public Sub StorePollingToFile(ByVal mEvent As PollingMessage, ByRef oXmlFile As XmlDocument, ByVal oEndBatch As Boolean, ByVal m_NetID As Integer)
        ' Any error jumps to ErrorHandler and ends the sub without raising. The caller's document
        ' reference is then left as it was, and no file may have been written.
        On Error GoTo ErrorHandler
        Dim xmlFile As XmlDocument
        Dim currentElement As XmlElement
        Dim fromqueue, todoFile, fromqueueTemp As String
        Dim bytesArray As Byte()
        ' A new document is created only when the caller has none yet; otherwise events accumulate
        ' in the caller's document.
        If oXmlFile Is Nothing Then
            xmlFile = New XmlDocument()
            xmlFile.LoadXml("<NewTrn></NewTrn>")
        Else
            xmlFile = oXmlFile
        End If
        ' At the end of a batch, mEvent is not recorded and the document is not reset here. The
        ' method returns right after the file is written.
        If oEndBatch Then
            Dim ms As Double
            ms = Now.Millisecond
            createIfNoDir(localFolder & "PolEvt")
            ' The name joins a timestamp, a 3-digit millisecond and a 6-digit network id. For
            ' example, ms 7 gives "007" and NetID 42 gives "0000042" cut to "000042". An id longer
            ' than six digits keeps only its last six.
            fromqueue = localFolder & "PolEvt\" & Format(Now, "yyMMdd_HHmmss") & "_" & Right("00" & CStr(ms), 3) & "_" & Right("00000" & CStr(m_NetID), 6)
            fromqueueTemp = fromqueue & ".tmp"
            todoFile = fromqueue & ".todo"
            Debug.Print(fromqueueTemp & vbCrLf)
            Using m_fileHandle As New FileStream(todoFile, FileMode.OpenOrCreate, FileAccess.Write, FileShare.None)
                Dim target As New UTF8Encoding()
                ' InnerXml holds the markup of the whole document. It is encoded as UTF-8 and
                ' written in a single call.
                bytesArray = target.GetBytes(xmlFile.InnerXml)
                m_fileHandle.Write(bytesArray, 0, bytesArray.Length)
                Debug.Print("Closing" & vbCrLf)
                m_fileHandle.Close()
                Debug.Print("closed" & vbCrLf)
            End Using
            Return
        End If
        Dim rootNode As XmlElement
        Dim newNode As XmlNode
        ' The root is NewTrn when the document was created above; otherwise it is whatever root
        ' the caller's document has.
        rootNode = xmlFile.DocumentElement
        newNode = xmlFile.CreateNode(XmlNodeType.Element, "POL", "")
        currentElement = CType(newNode, XmlElement)
        With mEvent
            currentElement.SetAttribute("EventType", .EventType)
            currentElement.SetAttribute("EventDate", Format(.EventDate, "dd/MM/yyyy HH:mm:ss"))
            currentElement.SetAttribute("FromReaderNum", .FromReaderNum)
            currentElement.SetAttribute("FromInputNum", .FromInputNum)
            ' Boolean fields pass through IIfTrue before being stored as attribute text.
            currentElement.SetAttribute("AccessGranted", IIfTrue(.AccessGranted))
            currentElement.SetAttribute("KeypadAlarmCode", IIfTrue(.KeypadAlarmCode))
            currentElement.SetAttribute("SuccesiveUnsuccefullTrials", IIfTrue(.SuccesiveUnsuccefullTrials))
            currentElement.SetAttribute("TransactionCode", .TransactionCode)
            currentElement.SetAttribute("CardNumber", .CardNumber)
            currentElement.SetAttribute("EventWeeklyProgramNumber", .EventWeeklyProgramNumber)
            currentElement.SetAttribute("ReflexNumber", .ReflexNumber)
            currentElement.SetAttribute("CardNewAPBLevel", .CardNewAPBLevel)
            currentElement.SetAttribute("InputGroupNumber", .InputGroupNumber)
            currentElement.SetAttribute("AccessDeniedReason", .AccessDeniedReason)
            currentElement.SetAttribute("TableErrorNumber", .TableErrorNumber)
            currentElement.SetAttribute("AlarmType", .AlarmType)
            currentElement.SetAttribute("fromInputAnalog", IIfTrue(.fromInputAnalog))
            currentElement.SetAttribute("AlarmDelayed", IIfTrue(.AlarmDelayed))
            currentElement.SetAttribute("DataLength", .DataLength)
            currentElement.SetAttribute("DataType", .DataType)
            currentElement.SetAttribute("CardUnknownNumber", .CardUnknownNumber)
            currentElement.SetAttribute("InputStatus", .InputStatus)
            currentElement.SetAttribute("OutputStatus", .OutputStatus)
            currentElement.SetAttribute("Tag", .Tag)
            currentElement.SetAttribute("TagIndex", .TagIndex)
            currentElement.SetAttribute("EscortCardCode", .EscortCardCode)
            currentElement.SetAttribute("FromSatelliteNum", .FromSatelliteNum)
            currentElement.SetAttribute("ActionCode", .ActionCode)
            currentElement.SetAttribute("NetID", .NetID)
            currentElement.SetAttribute("Index", -1)

        End With
        rootNode.AppendChild(newNode)
        ' The document is handed back through ByRef so that the next call appends to the same
        ' instance.
        oXmlFile = xmlFile
        Return
ErrorHandler:
    End Sub
    Public Sub Save(ByVal Filename As String, ByVal content As String)

    End Sub
    Private Sub createIfNoDir(ByVal oPath As String)
        ' A MkDir failure is ignored here. A missing folder then shows up when the file open in
        ' StorePollingToFile fails, and that sub ends through its error handler.
        On Error Resume Next
        If Not IsDirectory(oPath) Then
            Call MkDir(oPath)
        End If
    End Sub
    Public Function IsDirectory(ByVal SpecIn As String) As Boolean
        On Error Resume Next
        ' Dir returns an empty string when nothing matches. If an error occurs, the function keeps
        ' its default False.
        IsDirectory = (Dir(SpecIn, FileAttribute.Directory) <> "")
    End Function
End Module
