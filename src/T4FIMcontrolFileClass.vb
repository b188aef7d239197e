Imports System.Threading
Imports System.Xml

<Serializable()> Public Class T4FIMcontrolFileClass
    'Utility class to manage the shared control file

    ''' <summary>
    ''' Control file name
    ''' </summary>
    ''' <remarks></remarks>
    Public Const VELBERIO_CONTROL_FILE_NAME As String = "T4FIMcontrolFile.xml"

    Private Const XML_ROOT_NODE As String = "VELBERIO"

    Private Const CONTROL_FILE_PATH_AND_NAME As String = "C:\FIMProject\" & VELBERIO_CONTROL_FILE_NAME
    Private Const MUTEX_NAME As String = "VELBERIO_MUTEX:" & VELBERIO_CONTROL_FILE_NAME


    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns a setting from the control file - if not set, sets the setting to the default and returns the default
    ''' </summary>
    ''' <param name="attributeName">Name of the setting</param>
    ''' <param name="defaultValue">String containing the default value to be returned if the setting not found</param>
    ''' <param name="comment">Optional comment to add to the settings XML file above the setting to be stored</param>
    ''' <returns>A string containing the value of the attributeName from the control file or the defaultValue</returns>
    ''' <remarks></remarks>
    Public Function getSetting(ByVal attributeName As String, ByVal defaultValue As String, Optional ByVal comment As String = "") As String
        Dim mutexAcquired As Boolean = False
        Dim thisMutex As Mutex = Nothing
        Try
            ' The named mutex serializes the read-modify-write of the control file across
            ' processes.
            thisMutex = New Mutex(False, MUTEX_NAME)
            thisMutex.WaitOne()
            mutexAcquired = True

            Dim xmlDoc As New XmlDocument
            ' With no resolver, external DTDs and entities in the file are not fetched.
            xmlDoc.XmlResolver = Nothing

            ' A missing file is created with only the empty root element and is then loaded like
            ' an existing one.
            If Not System.IO.File.Exists(CONTROL_FILE_PATH_AND_NAME) Then
                'Need to create the file
                xmlDoc.LoadXml(String.Format("<{0} />", XML_ROOT_NODE))
                xmlDoc.Save(CONTROL_FILE_PATH_AND_NAME)
                xmlDoc = New XmlDocument
                xmlDoc.XmlResolver = Nothing
            End If

            xmlDoc.Load(CONTROL_FILE_PATH_AND_NAME)

            ' A file whose root is not VELBERIO gives Nothing here, so the next line throws. That
            ' error is logged and rethrown.
            Dim controlFileRoot As XmlNode = xmlDoc.SelectSingleNode(XML_ROOT_NODE)
            ' Element names cannot contain spaces, so the section name becomes
            ' "FenvaRa_Function_Evaluator".
            Dim selfNodeName As String = "FenvaRa Function Evaluator".Replace(" ", "_")
            Dim selfNode As XmlNode = controlFileRoot.SelectSingleNode(selfNodeName)
            If selfNode Is Nothing Then
                'Need to add a new section for this custom code
                Dim rootNode As XmlDocumentFragment = xmlDoc.CreateDocumentFragment
                rootNode.InnerXml = String.Format("<{0} />", selfNodeName)
                selfNode = controlFileRoot.AppendChild(rootNode)
                xmlDoc.Save(CONTROL_FILE_PATH_AND_NAME)
            End If

            ' attributeName is used as an XPath step, so it must be a valid element name.
            Dim attributeNode As XmlNode = selfNode.SelectSingleNode(attributeName)
            If attributeNode Is Nothing Then
                'Need to add the node for this attribute - with the default value
                Dim attributeNodeFragment As XmlDocumentFragment = xmlDoc.CreateDocumentFragment
                ' A comment containing "--" makes InnerXml throw. An empty comment still writes
                ' "<!--  -->".
                Dim thisNodeXML As String = String.Format("<!-- {0} -->", comment)
                attributeNodeFragment.InnerXml = thisNodeXML
                selfNode.AppendChild(attributeNodeFragment)

                attributeNodeFragment = xmlDoc.CreateDocumentFragment
                thisNodeXML = String.Format("<{0} />", attributeName)
                attributeNodeFragment.InnerXml = thisNodeXML
                attributeNode = selfNode.AppendChild(attributeNodeFragment)

                'Set the default
                attributeNode.InnerText = defaultValue
                xmlDoc.Save(CONTROL_FILE_PATH_AND_NAME)
            End If

            ' An existing empty element returns "" rather than defaultValue.
            Return attributeNode.InnerText

        Catch ex As System.Exception
            ' Failures go to a separate file without taking the trace log mutex, then they are
            ' rethrown.
            LoggingClass.logDataWithoutMutex("C:\FIMProject\controlLog.txt", "T4FIMcontrolFileClass-" & ex.Message & " at " & ex.StackTrace)
            Throw
        Finally
            If mutexAcquired Then thisMutex.ReleaseMutex()
            If thisMutex IsNot Nothing Then thisMutex.Close()
        End Try
    End Function

End Class
