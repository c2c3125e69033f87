Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools

''' <summary>
''' Komplexdefinition eines Blocks: Attributdefinitionen, Blockextensions, Name, Größe ....
''' </summary>
Public Class VerkehrDef_Block

    Friend pBlName As String = ""
    Friend pSizeX As Double
    Friend pSizeY As Double

    ''' <summary>
    ''' Shared cache keyed by upper-case block name and used by all drawings. An entry is never
    ''' refreshed, so a redefined block, or a same-named block in another drawing, gets the size
    ''' measured first.
    ''' </summary>
    Private Shared pBlockDefColl As New Collection

    Public Sub New(ByVal BlName As String, ByVal SizeX As Double, ByVal SizeY As Double)
        pBlName = BlName
        pSizeX = SizeX
        pSizeY = SizeY
    End Sub

    ''' <summary>
    ''' Liefert die Blockdefinition für eine Blockreferenz (SizeX, SizeY der Geometrie-Extensions)
    ''' </summary>
    Public Shared Function getBlockDef(ByRef BlRef As BlockReference) As VerkehrDef_Block
        Dim tmpBlockDef As VerkehrDef_Block = Nothing
        If Not pBlockDefColl.Contains(BlRef.Name.ToUpper()) Then
            'Wenn in Liste nicht enthalten, neue Blockdef erzeugen, Objekt für Geometrie-Extension erzeugen und die 
            'Objekte wieder freigeben....etwas umständlich, aber anders nicht machbar
            Dim tempBlRefObj As New BlockReference(Point3d.Origin, BlRef.BlockTableRecord)
            Dim tmpEXnt As Extents3d = tempBlRefObj.GeometricExtents
            Dim tmpBlDef As New VerkehrDef_Block(BlRef.Name, _
                                                 tmpEXnt.MaxPoint.X - tmpEXnt.MinPoint.X, _
                                                 tmpEXnt.MaxPoint.Y - tmpEXnt.MinPoint.Y)
            pBlockDefColl.Add(tmpBlDef, tempBlRefObj.Name.ToUpper())
            tempBlRefObj.Dispose() : tempBlRefObj = Nothing
            tmpBlockDef = tmpBlDef
        Else
            'Wenn vorhanden, dieses Objekt zurückgeben
            tmpBlockDef = pBlockDefColl(BlRef.Name.ToUpper)
        End If

        Return tmpBlockDef
    End Function

End Class

Public Class VerkehrDef_BlockAttributes

    Private pAttColl As New Collection

    Public Sub New(ByRef TrAct As Transaction, ByRef BlRef As BlockReference)
        'Alle Attribute einlesen
        If Not BlRef.AttributeCollection Is Nothing AndAlso BlRef.AttributeCollection.Count > 0 Then
            For Each tmpeID As ObjectId In BlRef.AttributeCollection
                If tmpeID.IsValid AndAlso Not tmpeID.IsErased Then
                    Dim AttRef As AttributeReference = getObjectByObjectID(TrAct, tmpeID, OpenMode.ForRead)
                    Dim BlRefAttr As New VerkehrDef_BlockAttItem(AttRef, BlRef.ScaleFactors)

                    ' Keyed by upper-case, trimmed tag, so with duplicate tags the first
                    ' attribute wins. Invalid or erased IDs are skipped.
                    If Not pAttColl.Contains(BlRefAttr.Key) Then
                        pAttColl.Add(BlRefAttr, BlRefAttr.Key)
                    End If
                End If
            Next
        End If
    End Sub

End Class

Public Class VerkehrDef_BlockAttItem

    Private pAttTagStr As String = ""
    Private pTextStr As String = ""
    Private pTextHeight As Double = 0
    Private pTextWidthFactor As Double = 0
    Private pIsVisible As Boolean = True

    Public Sub New(ByRef AttRef As AttributeReference, ByVal BlRefScaleFactors As Scale3d)
        pAttTagStr = AttRef.Tag.ToUpper.Trim
        pTextStr = AttRef.TextString
        ' Divided by the size of the X scale of the reference to get the unscaled height: height
        ' 2.5 at X scale 0.5 or -0.5 (mirrored) gives 5. The width factor is kept as is.
        pTextHeight = AttRef.Height / Math.Abs(BlRefScaleFactors.X)
        pTextWidthFactor = AttRef.WidthFactor
        pIsVisible = Not AttRef.Invisible
    End Sub

    Friend ReadOnly Property Key() As String
        Get
            Return pAttTagStr
        End Get
    End Property
End Class
