Imports TORTERIO.HMap.HMapDB

<Serializable()>
Public Class VerkehrObjects
    <Xml.Serialization.XmlArray("VerkehrObjectsArray"), Xml.Serialization.XmlArrayItem("VerkehrObject", GetType(VerkehrObj_Base))>
    Public VerkehrObjArr As ArrayList
    Sub New()
        VerkehrObjArr = New ArrayList
    End Sub
    ''' <summary>
    ''' Add a Verkehr-Object
    ''' </summary>
    ''' <param name="Item">Object to add</param>
    ''' <returns>Index</returns>
    Function addVerkehrObject(ByRef Item As VerkehrObj_Base) As Integer
        Return VerkehrObjArr.Add(Item)
    End Function
    ''' <summary>
    ''' Find Verkehr-Object
    ''' </summary>
    ''' <param name="SearchObjType">Type of object</param>
    ''' <param name="IDStr">ID to find</param>
    ''' <param name="FindFirstOnly">Flag: Find only the first</param>
    ''' <returns>Array of found objects</returns>
    Function getVerkehrObject_ByID(ByRef SearchObjType As Type, ByRef IDStr As String, ByVal FindFirstOnly As Boolean) As VerkehrObj_Base()
        ' With no match the result is an empty array, never Nothing.
        getVerkehrObject_ByID = New VerkehrObj_Base() {}
        Dim sid As String = IDStr.Trim.ToUpper
        If Not VerkehrObjArr Is Nothing Then
            If VerkehrObjArr.Count > 0 Then
                For Each voj As VerkehrObj_Base In VerkehrObjArr
                    ' Exact type match: a subclass of SearchObjType is not returned.
                    If SearchObjType.Equals(voj.GetType) Then
                        ' Only the search ID is trimmed, so a stored ID with surrounding spaces
                        ' never matches.
                        If voj.ID.ToUpper = sid Then
                            ' The array grows by one per hit: upper bound -1 becomes 0, giving
                            ' length 1.
                            ReDim Preserve getVerkehrObject_ByID(getVerkehrObject_ByID.GetUpperBound(0) + 1)
                            getVerkehrObject_ByID.SetValue(voj, getVerkehrObject_ByID.GetUpperBound(0))
                            If FindFirstOnly Then Exit For
                        End If
                    End If
                Next
            End If
        End If
    End Function
    ''' <summary>
    ''' Count Function
    ''' </summary>
    ''' <returns>Number of added Objects</returns>
    Function Count() As Integer
        Count = 0
        ' The list field is public and may be set to Nothing, which counts as 0.
        If Not VerkehrObjArr Is Nothing Then
            Count = VerkehrObjArr.Count
        End If
    End Function
End Class
