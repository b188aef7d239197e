Imports Microsoft.ResourceManagement.Automation
Imports Microsoft.ResourceManagement.Automation.ObjectModel

''' <summary>
''' Wraps the identity service's ExportConfig to look up single attribute values and to list all
''' objects of one type.
''' </summary>
<Serializable()> Public Class GetDataFromFIMClass

    Private _exportConfig As Microsoft.ResourceManagement.Automation.ExportConfig

    ''' <summary>
    ''' Initialize the connection to the FIM service
    ''' </summary>
    ''' <param name="uri">OPTIONAL: Defaults to 'http://localhost:5725/ResourceManagementService'</param>
    ''' <remarks></remarks>
    Public Sub New(Optional ByVal uri As String = "http://localhost:5725/ResourceManagementService")
        ' Only the Uri is stored here; the service is contacted each time Invoke runs in readData
        ' or getObjects.
        _exportConfig = New Microsoft.ResourceManagement.Automation.ExportConfig()
        _exportConfig.Uri = uri
    End Sub

    Public Sub [close]()

    End Sub

    ''' <summary>
    ''' Retrieve an attribute value from an object
    ''' </summary>
    ''' <param name="exportObjectDetails">Retrieved object from MIM Service</param>
    ''' <param name="attribueName">Attribute to find</param>
    ''' <param name="required">OPTIONAL: when False, a missing attribute gives Nothing instead of throwing</param>
    ''' <returns>The value of the attribute requested</returns>
    ''' <remarks></remarks>
    Private Function getAttribute(ByVal exportObjectDetails As ResourceManagementObject, ByVal attribueName As String, Optional ByVal required As Boolean = True) As String
        ' An attribute that is present but holds Nothing is treated as missing.
        Dim result As String = Nothing
        For Each thisAttribute As ResourceManagementAttribute In exportObjectDetails.ResourceManagementAttributes
            ' Attribute names match case-insensitively, so "DisplayName" and "displayname" are the
            ' same attribute.
            If thisAttribute.AttributeName.ToLower = attribueName.ToLower Then
                result = thisAttribute.Value
                Exit For
            End If
        Next
        If result Is Nothing And required Then
            Throw New System.Exception(String.Format("Could not find attribute called '{0}'.", attribueName))
        End If
        Return result
    End Function

    ''' <summary>
    ''' Return an attribute value from a specific object in the MIM Service
    ''' </summary>
    ''' <param name="objectTypeName">Object's type name</param>
    ''' <param name="srchAttributeName">Attribute name to search for</param>
    ''' <param name="srchAttributeValue">The value of the search attribute required (matched without regard to case)</param>
    ''' <param name="returnAttributeName">Attribute name's value to return</param>
    ''' <returns>Value of the return attribute name or throws an exception on failure</returns>
    ''' <remarks></remarks>
    Public Function readData(ByVal objectTypeName As String, ByVal srchAttributeName As String, ByVal srchAttributeValue As String, ByVal returnAttributeName As String) As String
        Dim result As String = Nothing
        Dim exportedObjects() As String
        ReDim exportedObjects(0)
        exportedObjects(0) = objectTypeName
        ' Each call replaces the export filter on the shared config, so the next call's type name
        ' overrides this one.
        _exportConfig.CustomConfig = exportedObjects
        For Each exportObject As ObjectModel.ExportObject In _exportConfig.Invoke()
            Dim exportData As ResourceManagementObject = exportObject.ResourceManagementObject
            ' An object without srchAttributeName is passed over. Both values are lower-cased, so
            ' the match ignores case.
            Dim srchValue As String = getAttribute(exportData, srchAttributeName, False)
            If srchValue IsNot Nothing AndAlso srchValue.ToLower = srchAttributeValue.ToLower Then
                ' The first match wins; later objects with the same search value are not looked
                ' at.
                result = getAttribute(exportData, returnAttributeName)
                Exit For
            End If
        Next
        If result Is Nothing Then
            Throw New System.Exception(String.Format("Could not find object type '{0}' where '{1}'='{2}'", objectTypeName, srchAttributeName, srchAttributeValue))
        End If
        Return result
    End Function

    ''' <summary>
    ''' Return an array of objects of a specific type
    ''' </summary>
    ''' <param name="objectName">Type of object to retrieve</param>
    ''' <returns>Hashtable of values from the object type requested.  DisplayName is key, GUID is value.</returns>
    ''' <remarks>This should be used with caution as on some service, there may be a large number of objects in the response</remarks>
    Public Function getObjects(ByVal objectName As String) As Hashtable
        Dim results As New Hashtable
        Dim exportedObjects() As String
        ReDim exportedObjects(0)
        exportedObjects(0) = objectName
        _exportConfig.CustomConfig = exportedObjects
        For Each exportObject As ObjectModel.ExportObject In _exportConfig.Invoke()
            Dim exportData As ResourceManagementObject = exportObject.ResourceManagementObject
            Dim objectDisplayName As String = Nothing
            Dim objectGUID As String = Nothing
            For Each thisAttribute As ResourceManagementAttribute In exportData.ResourceManagementAttributes
                ' Only DisplayName and ObjectID are read; every other attribute is ignored.
                Select Case thisAttribute.AttributeName.ToLower
                    Case "displayname"
                        objectDisplayName = thisAttribute.Value
                    Case "objectid"
                        ' The "urn:uuid:" prefix (9 characters) is cut off before parsing. A value
                        ' shorter than the prefix, or not a GUID, throws.
                        Dim myGuid As New System.Guid(thisAttribute.Value.Substring("urn:uuid:".Length))
                        ' The GUID is rewritten in the default hyphenated lower-case form, for
                        ' example "0f8fad5b-d9cb-469f-a165-70867728950e".
                        objectGUID = myGuid.ToString
                End Select
                If objectDisplayName IsNot Nothing And objectGUID IsNot Nothing Then Exit For
            Next
            ' An object with no DisplayName cannot be a key and is left out; of objects sharing a
            ' display name, the first is kept.
            If objectDisplayName IsNot Nothing AndAlso Not results.ContainsKey(objectDisplayName) Then
                results.Add(objectDisplayName, objectGUID)
            End If
        Next
        Return results
    End Function

End Class
