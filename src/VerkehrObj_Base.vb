' Wraps one AutoCAD entity, a block reference or a curve, as a drawing object that keeps a
' snapshot of its position, size, rotation, extents, layer, layer color and block definition, read
' once by the entity constructor. The shared factory getVerkehrObj_from_AcadEnt reads an entity's
' XData application names and attribute tags and picks the subclass to build, returning Nothing
' when no rule fits. The conversion methods then work from the snapshot: isGreySymbol2D decides
' the current mode, convertToColor2D and convertToGrey2D move an entity to another layer or swap
' its block definition, and resetColorMode2D puts the layer and block name from the snapshot back.
' The conversions do not refresh the snapshot, so a later resetColorMode2D undoes them. Every
' drawing access goes through the Transaction the caller passes in, so that transaction must be
' active for the whole call. Parent and slave links between objects are plain references that the
' caller maintains.
Option Explicit On

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.PlottingServices
Imports TORTERIO.HMap.HMapDB
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

''' <summary>
''' Subclasses supply the type flags isTypeVZ and isTypeBM, the hasToHaveParent rule, parent lookup
''' and ID assignment. This class holds the state and behaviour that all subclasses share.
''' </summary>
<Serializable()> _
Public MustInherit Class VerkehrObj_Base

#Region "Helperklasse"
    ''' <summary>
    ''' Defines the AutoCAD-Color of the Layer of the symbol
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum GreyState
        isGrey = 0
        isColor = 1
        ''' <summary>
        ''' isGreySymbol2D starts from isUnknown and keeps that value only when a subclass reports
        ''' neither isTypeBM nor isTypeVZ. The numbers are given explicitly, so reordering the
        ''' members does not change their values.
        ''' </summary>
        isUnknown = 2
    End Enum
#End Region

#Region "Properties"

#Region "Property-Variablen"
    'VerkehrObj_Base ------------------
    Friend pID As String = ""
    ''' <summary>
    ''' The validity dates are kept as plain strings, and the setters accept any text without
    ''' checking the format.
    ''' </summary>
    Private pValid_DateStart As String = ""
    Private pValid_DateEnd As String = ""
    Private pExternalDocs As String = ""
    Private pStatus As Short = 0
    'VerkehrObj_Base AutoCAD-Daten ----
    Private pGeomObjID As ObjectId
    ''' <summary>
    ''' Keeps its default value when the extents helper returns False, or when the entity is neither
    ''' a block reference nor a curve.
    ''' </summary>
    Private pGeom2DExtents As Extents3d
    Private pGeom2DPos As Point3d
    ''' <summary>
    ''' Rotation in radians, copied from BlockReference.Rotation. It stays 0 for curves.
    ''' isSameRotation compares this value between two objects.
    ''' </summary>
    Private pGeom2DRotRad As Double = 0
    ''' <summary>
    ''' For blocks this is [width, height] from getBlockRefSize. For curves it is a two-element
    ''' array of zeros. For any other entity it stays Nothing.
    ''' </summary>
    Private pGeom2DSize() As Double
    Private pGeom2D_Layer As String = ""
    ''' <summary>
    ''' Color of the entity's layer, captured at construction. isGreySymbol2D reads its ColorValue
    ''' to classify BM objects.
    ''' </summary>
    Private pGeom2D_LayerColor As Color = Nothing
    'VerkehrObj_2D/3D ------------------
    Private pGeom3DZ As Double = 0
    ''' <summary>
    ''' The Z values are not filled by the entity constructor. They are set only through their
    ''' properties.
    ''' </summary>
    Private pGeom3DZ_RelToParent As Double = 0
    Private pGeom3D_Layer As String = ""
    'Sonstige Variablen
    Private pIsVzGroup As Boolean = False
    ''' <summary>
    ''' Both group flags come from the block name in the constructor, and at most one of them is
    ''' set.
    ''' </summary>
    Private pIsVzGroupEnd As Boolean = False
    Private pIsVzBackground As Boolean = False
    'Symbol-Defs & Symbol-Att Defs
    Private pVerkehrBlockDef As VerkehrDef_Block = Nothing
    ''' <summary>
    ''' Built only for block references. Curves keep Nothing, so BlockName2D returns "" for them.
    ''' </summary>
    Private pVerkehrAttDefs As VerkehrDef_BlockAttributes = Nothing
    'BodenMarkierung-Linie/Flaeche
    Friend pVerkehrBMGroupID As String = ""
    ''' <summary>
    ''' Read from the XData entry that directly follows a matching application name, converted with
    ''' CInt.
    ''' </summary>
    Private pVerkehrBMEntType As Integer = 0
    'Beziehungen zu/von anderen Objekten
    'für lesende Objekte muss für direkten Zugriff beim Auslesen der Datenbank damit gesetzt werden
    Private pVerkehrParentObj As VerkehrObj_Base = Nothing
    ''' <summary>
    ''' Both slave collections stay Nothing until the first add call creates them, so readers must
    ''' test for Nothing.
    ''' </summary>
    Private pVerkehrSlaveObjs As Collection = Nothing
    Private pVerkGroupSlaveObjs As Collection = Nothing
    Friend isSavedInDB As Boolean = False
#End Region
#Region "Standard-Properties"
    ''' <summary>
    ''' ID of the Verkehrobject in combination with AppName
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("ID")> _
    <System.ComponentModel.Category("VerkehrObjBase")> _
     <System.ComponentModel.DefaultValue("")> _
     <System.ComponentModel.Description("Eindeutige ID des Objekts")> _
    Public ReadOnly Property [ID]() As String
        Get
            ' pID is Friend, so other code in the assembly can set it. The entity constructor
            ' fills it from an XData value that starts with "DB_ID:".
            Return pID
        End Get
    End Property
    ''' <summary>
    ''' Starting date of validity (Format: YYYYMMDD)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Gültigkeit Start")> _
    <System.ComponentModel.Category("VerkehrObjBase")> _
     <System.ComponentModel.DefaultValue("")> _
     <System.ComponentModel.Description("Datum mit Beginn der Gültigkeit (Format: 'YYYYMMDD')")> _
    Public Property [Valid_DateStart]() As String
        Get
            Return pValid_DateStart
        End Get
        Set(ByVal value As String)
            pValid_DateStart = value
        End Set
    End Property
    ''' <summary>
    ''' Endig date of validity (Format: YYYYMMDD)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Gültigkeit Ende")> _
    <System.ComponentModel.Category("VerkehrObjBase")> _
     <System.ComponentModel.DefaultValue("")> _
     <System.ComponentModel.Description("Datum mit Ende der Gültigkeit (Format: 'YYYYMMDD')")> _
    Public Property [Valid_DateEnd]() As String
        Get
            Return pValid_DateEnd
        End Get
        Set(ByVal value As String)
            pValid_DateEnd = value
        End Set
    End Property
    ''' <summary>
    ''' Status of the object
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Status")> _
    <System.ComponentModel.Category("VerkehrObjBase")> _
     <System.ComponentModel.DefaultValue("")> _
     <System.ComponentModel.Description("Status des Objekts")> _
    Public Property [Status]() As Short
        Get
            Return pStatus
        End Get
        Set(ByVal value As Short)
            pStatus = value
        End Set
    End Property
#End Region
#End Region 'properties

#Region "MustOverride"
    ''' <summary>
    ''' When isTypeBM is True and all BM objects are requested, the color conversions cast Me to
    ''' VerkehrObj_BMBase. Any subclass reporting isTypeBM must therefore derive from it, or the
    ''' cast fails into the conversion's catch block.
    ''' </summary>
    Public MustOverride ReadOnly Property isTypeVZ() As Boolean
    Public MustOverride ReadOnly Property isTypeBM() As Boolean
    Friend MustOverride ReadOnly Property hasToHaveParent() As Boolean
    Public MustOverride Function getParentObj(ByRef TrAct As Transaction, ByRef VerkObjs As VerkehrObjects, ByVal Reset As Boolean) As VerkehrObj_Base
    Friend MustOverride Function setID(ByRef TrAct As Transaction, ByVal IDStr As String) As Boolean
#End Region

#Region "Konstruktoren"
    ''' <summary>
    ''' Leaves every field at its declared default. GeomObjID is then not valid, so
    ''' getAttributesAsDbString returns "" for such an object.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Takes a snapshot of the entity. Block references and curves fill different fields, and the
    ''' layer and XData are read for every entity type.
    ''' </summary>
    Public Sub New(ByRef TrAct As Transaction, ByRef Ent As Entity)
        pGeomObjID = Ent.ObjectId

        If TypeOf Ent Is BlockReference Then
            Dim BlRef As BlockReference = CType(Ent, BlockReference)
            Dim BlName As String = BlRef.Name
            Dim ExtMin As Point3d
            Dim ExtMax As Point3d

            ' Like with surrounding "*" matches the text anywhere in the upper-cased name. For
            ' example "X_VZ00_GROUP_END" sets the end flag and "X_VZ00_GROUP" sets the group flag,
            ' because "END" is looked for anywhere in the name.
            If BlName.ToUpper Like "*VZ00_GROUP*" Then
                If BlRef.Name.ToUpper Like "*END*" Then
                    pIsVzGroupEnd = True
                Else
                    pIsVzGroup = True
                End If
            ElseIf BlName.ToUpper Like "*VZ00_BACKGROUND*" Then
                pIsVzBackground = True
            End If

            ' Extents exclude the attribute references and are stored only when the helper reports
            ' success.
            If TORTERIOAcadConn.TORTERIOAcTools.getBlockRefExtentsWithoutAttReferences(BlRef, ExtMin, ExtMax) Then pGeom2DExtents = New Extents3d(ExtMin, ExtMax)
            ' Goes through the property setter, so the stored position always has Z = 0.
            Geom2D_Pos = BlRef.Position
            pGeom2DSize = getBlockRefSize(BlRef)
            pGeom2DRotRad = BlRef.Rotation
            pVerkehrBlockDef = VerkehrDef_Block.getBlockDef(BlRef)
            pVerkehrAttDefs = New VerkehrDef_BlockAttributes(TrAct, BlRef)

        ElseIf TypeOf Ent Is Curve Then
            ' A curve uses its start point as position, gets a zero size and takes its extents
            ' straight from GeometricExtents, with no rotation.
            Geom2D_Pos = CType(Ent, Curve).StartPoint
            pGeom2DSize = New Double(1) {}
            pGeom2DExtents = Ent.GeometricExtents
        End If

        ' The layer record is opened only to read its color. The layer name comes directly from
        ' Ent.Layer.
        Dim LayerRec As LayerTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, Ent.LayerId, OpenMode.ForRead)
        pGeom2D_Layer = Ent.Layer
        pGeom2D_LayerColor = LayerRec.Color

        ' Idx follows the position of the current TypedValue, so the value after an
        ' application-name entry can be read as that application's payload.
        If Not (Ent.XData Is Nothing) Then
            Dim Idx As Integer = 0
            Dim XDataArr() As TypedValue = Ent.XData.AsArray
            For Each aTypedValue As TypedValue In XDataArr
                If aTypedValue.TypeCode = DxfCode.ExtendedDataRegAppName Then
                    ' A later matching application name overwrites the group ID and type that an
                    ' earlier one stored.
                    If aTypedValue.Value.ToString.ToUpper.StartsWith("HMAPVERKEHR") Then
                        pVerkehrBMGroupID = aTypedValue.Value.ToString
                        ' The bounds check skips the type when the application name is the last
                        ' XData entry.
                        If Not (XDataArr.GetUpperBound(0) < Idx + 1) Then pVerkehrBMEntType = CInt(XDataArr(Idx + 1).Value)
                    ElseIf aTypedValue.Value.ToString.ToUpper = "HMap_BodenMarkierung_DBInterface2".ToUpper Then
                        ' Mid from position 7 removes the six-character "DB_ID:" prefix, so
                        ' "DB_ID:4711" gives "4711". This prefix test is case-sensitive, unlike
                        ' the upper-cased application-name test.
                        If XDataArr(Idx + 1).Value.ToString.StartsWith("DB_ID:") Then pID = Mid(XDataArr(Idx + 1).Value.ToString, 7)
                    End If
                End If
                ' Incremented for every entry, including those that are skipped, so Idx always
                ' equals the index of aTypedValue.
                Idx += 1
            Next
        End If
    End Sub
#End Region

#Region "Property-Subs"
    'Standard-Properties _____________________________________________________________________
    'AutoCAD-Daten________________________________________________________________________________________
    ''' <summary>
    ''' ObjectID des Geometrieobjektes in AutoCAD
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.DisplayName("AutoCAD-ObjectID")> _
    <System.ComponentModel.Category("VerkehrObjBase AutoCAD-Daten")> _
    <System.ComponentModel.DefaultValue("")> _
    <System.ComponentModel.Description("AutoCAD ObjectID")> _
    Public Property GeomObjID() As ObjectId
        Get
            Return pGeomObjID
        End Get
        Set(ByVal value As ObjectId)
            pGeomObjID = value
        End Set
    End Property
    ''' <summary>
    ''' 2D/liegende Position des Symbols in AutoCAD
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.DisplayName("AutoCAD-GeomPos")> _
    <System.ComponentModel.Category("VerkehrObjBase AutoCAD-Daten")> _
    <System.ComponentModel.DefaultValue("")> _
    <System.ComponentModel.Description("AutoCAD Position des Objekts (2D/liegend)")> _
    Public Property Geom2D_Pos() As Point3d
        Get
            Return pGeom2DPos
        End Get
        Set(ByVal value As Point3d)
            ' Flattens to the XY plane, so (5, 3, 2) is stored as (5, 3, 0).
            If value.Z <> 0 Then
                pGeom2DPos = New Point3d(value.X, value.Y, 0)
            Else
                pGeom2DPos = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' 2D/liegende Blockabmessung des Symbols in AutoCAD
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Geom2D_Size() As Double()
        Get
            ' Returns the stored array itself, so a caller that changes its elements changes this
            ' object's size.
            Return pGeom2DSize
        End Get
        Set(ByVal value As Double())
            pGeom2DSize = value
        End Set
    End Property
    Public Property Geom2D_RotRad As Double
        Get
            Return pGeom2DRotRad
        End Get
        Set(value As Double)
            pGeom2DRotRad = value
        End Set
    End Property
    ''' <summary>
    ''' 2D/liegende oder rotierte Extents des Symbols in AutoCAD
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.DisplayName("AutoCAD-GeomExtents")> _
    <System.ComponentModel.Category("VerkehrObjBase AutoCAD-Daten")> _
    <System.ComponentModel.DefaultValue("")> _
    <System.ComponentModel.Description("AutoCAD Extents des Objekts (2D/liegend/rotiert)")> _
    Public Property Geom2D_Extents() As Extents3d
        Get
            Return pGeom2DExtents
        End Get
        Set(ByVal value As Extents3d)
            pGeom2DExtents = value
        End Set
    End Property
    ''' <summary>
    ''' Layer des Symbol-Objektes 2D
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.DisplayName("AutoCAD-GeomLayer 2D")> _
     <System.ComponentModel.Category("VerkehrObjBase AutoCAD-Daten")> _
     <System.ComponentModel.DefaultValue("")> _
     <System.ComponentModel.Description("Layer des Objekts (2D/liegend/rotiert)")> _
    Public ReadOnly Property [Geom2D_Layer]() As String
        Get
            Return pGeom2D_Layer
        End Get
    End Property
    Public Property Geom3D_Z() As Double
        Get
            Return pGeom3DZ
        End Get
        Set(ByVal value As Double)
            pGeom3DZ = value
        End Set
    End Property
    Public Property Geom3D_Z_RelToParent() As Double
        Get
            Return pGeom3DZ_RelToParent
        End Get
        Set(ByVal value As Double)
            pGeom3DZ_RelToParent = value
        End Set
    End Property
    ''' <summary>
    ''' Layer des Symbol-Objektes 3D
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.DisplayName("AutoCAD-GeomLayer 3D")> _
     <System.ComponentModel.Category("VerkehrObjBase AutoCAD-Daten")> _
     <System.ComponentModel.DefaultValue("")> _
     <System.ComponentModel.Description("Layer des Objekts (3D)")> _
    Public ReadOnly Property [Geom3D_Layer]() As String
        Get
            Return pGeom3D_Layer
        End Get
    End Property

    '________________________________________________________________________________________
    'Symbol-Defs & Symbol-Att Defs
    Public ReadOnly Property [BlockName2D]() As String
        Get
            ' Empty for curves and other entities that have no block definition.
            If pVerkehrBlockDef Is Nothing Then
                Return ""
            Else
                Return pVerkehrBlockDef.pBlName
            End If
        End Get
    End Property
    Public ReadOnly Property [BlockName2D_isGrey]() As Boolean
        Get
            ' Matches "_SW" anywhere in the name, while isGreySymbol2D tests only the end. A name
            ' like "A_SW_B" is therefore True here but counts as color there.
            Return BlockName2D.ToUpper.Contains("_SW")
        End Get
    End Property
    Public ReadOnly Property [BlockName3D]() As String
        Get
            Return ""
        End Get
    End Property

    Public Property [ExternalDocs]() As String
        Get
            Return pExternalDocs
        End Get
        Set(ByVal value As String)
            pExternalDocs = value
        End Set
    End Property
#End Region 'Property-Subs

#Region "Beziehungen zu/von anderen Objekten"
    'für lesende Objekte muss für direkten Zugriff beim Auslesen der Datenbank damit gesetzt werden
    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.DisplayName("Parent Object")> _
     <System.ComponentModel.Category("VerkehrObjBase")> _
     <System.ComponentModel.DefaultValue("")> _
     <System.ComponentModel.Description("Parent Object")> Friend Property ParentObj() As VerkehrObj_Base
        Get
            ' A plain reference with no back link. Setting a parent does not add this object to
            ' the parent's slaves.
            Return pVerkehrParentObj
        End Get
        Set(ByVal value As VerkehrObj_Base)
            pVerkehrParentObj = value
        End Set
    End Property
    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.DisplayName("Slave Objects")> _
     <System.ComponentModel.Category("VerkehrObjBase")> _
     <System.ComponentModel.DefaultValue("")> _
     <System.ComponentModel.Description("Slave Objects")> Friend ReadOnly Property SlaveObjs() As Collection
        Get
            ' Nothing until addSlaveObj has been called at least once.
            Return pVerkehrSlaveObjs
        End Get
    End Property
    Friend ReadOnly Property isBackgroundVZ As Boolean
        Get
            Return pIsVzBackground
        End Get
    End Property
    Friend ReadOnly Property isGroupVZ As Boolean
        Get
            Return pIsVzGroup
        End Get
    End Property
    Friend ReadOnly Property isGroupEndVZ As Boolean
        Get
            Return pIsVzGroupEnd
        End Get
    End Property
    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.DisplayName("Group-Slave Objects")> _
     <System.ComponentModel.Category("VerkehrObjBase")> _
     <System.ComponentModel.DefaultValue("")> _
     <System.ComponentModel.Description("Group-Slave Objects")> Friend Property GroupSlaveObjs() As Collection
        Get
            Return pVerkGroupSlaveObjs
        End Get
        Set(ByVal value As Collection)
            pVerkGroupSlaveObjs = value
        End Set
    End Property
    ''' <summary>
    ''' checks if the rotation given by Vector of Block of this instance is equal the rotation given with another
    ''' </summary>
    ''' <param name="OtherSymb"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Friend Function isSameRotation(ByRef OtherSymb As VerkehrObj_Base) As Boolean
        ' getAngleDiff gives the difference between the two stored radian rotations. For example,
        ' 0.10 and 0.25 differ by 0.15, which is below the limit, so they count as the same
        ' rotation. 0.10 and 0.40 differ by 0.30, so they do not.
        Dim Deg As Double = TORTERIOAcadConn.TORTERIOAcTools.getAngleDiff(pGeom2DRotRad, OtherSymb.pGeom2DRotRad)
        Return (Math.Abs(Deg) < 0.17453292519943295) 'if the angle difference is below 10° then its aligned
    End Function

    ''' <summary>
    ''' Add a SlaveObj; you have to insert the MasterObjs also into the SlaveObjs-List
    ''' </summary>
    ''' <param name="VerkObj"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function addSlaveObj(ByRef VerkObj As VerkehrObj_Base) As Boolean
        ' Always returns True. Collection.Add without a key accepts the same object twice, so
        ' callers must avoid duplicates themselves.
        Dim isOK As Boolean = True
        If pVerkehrSlaveObjs Is Nothing Then pVerkehrSlaveObjs = New Collection
        pVerkehrSlaveObjs.Add(VerkObj)
        Return isOK
    End Function
    Friend Function addGroupSlaveObj(ByRef VerkObj As VerkehrObj_VZ) As Boolean
        Dim isOK As Boolean = True
        ' Same lazy creation and duplicate behaviour as addSlaveObj, but only for VerkehrObj_VZ
        ' entries.
        If pVerkGroupSlaveObjs Is Nothing Then pVerkGroupSlaveObjs = New Collection
        pVerkGroupSlaveObjs.Add(VerkObj)
        Return isOK
    End Function
#End Region

#Region "Attribute-Auswertung"
    ''' <summary>
    ''' Get all atts and their textstring, height and widthfactor and put them into a big string
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function getAttributesAsDbString(ByRef TrAct As Transaction, ByVal Sep1 As String, ByVal Sep2 As String) As String
        ' Builds one record per live attribute as Tag, TextString, Height and WidthFactor joined
        ' by Sep2, and joins the records with Sep1. With Sep1 "|" and Sep2 ";" two attributes give
        ' "A;x;2.5;1|B;y;2.5;1". Height and WidthFactor use Double.ToString, so the decimal
        ' separator follows the current culture.
        Dim AttStr As String = ""

        ' ObjectClass is read from the id without opening the object, so any entity that is not a
        ' block reference is rejected before the transaction is used.
        If pGeomObjID.IsValid AndAlso pGeomObjID.ObjectClass.DxfName.ToUpper = "INSERT" Then

            Dim AcBlRef As BlockReference = TryCast(TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, pGeomObjID, OpenMode.ForRead), BlockReference)
            If Not (AcBlRef Is Nothing) Then

                If Not (AcBlRef.AttributeCollection Is Nothing) AndAlso AcBlRef.AttributeCollection.Count > 0 Then
                    For Each AttRefObjID As ObjectId In AcBlRef.AttributeCollection
                        ' Invalid or erased attribute ids are skipped and leave no empty record
                        ' behind.
                        If AttRefObjID.IsValid AndAlso Not (AttRefObjID.IsErased) Then
                            Dim AttRef As AttributeReference = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, AttRefObjID, OpenMode.ForRead)
                            AttStr &= Sep1 & AttRef.Tag & Sep2 & AttRef.TextString & Sep2 & AttRef.Height.ToString & Sep2 & AttRef.WidthFactor.ToString
                        End If
                    Next
                    ' Removes the leading Sep1 that the first record added. With no usable
                    ' attributes the result stays "".
                    If AttStr.StartsWith(Sep1) Then AttStr = Mid(AttStr, Sep1.Length + 1)
                End If

            End If

        End If

        Return AttStr
    End Function

#End Region

#Region "Other Methods"
    'isGreySymbol2D-Abfrage -------------------------------------------------------------------
    ''' <summary>
    ''' Abfrage welche Farbsymbol verwendet wird
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function isGreySymbol2D() As GreyState
        ' BM objects are judged by the layer color captured at construction, and VZ objects by the
        ' "_SW" ending of their block name.
        Dim FarbMode As GreyState = GreyState.isUnknown
        If isTypeBM Then
            Dim aColor As System.Drawing.Color = pGeom2D_LayerColor.ColorValue
            ' Red must exceed both green and blue by more than 10, and green and blue must differ
            ' by less than 20. For (255, 0, 0): 245 > 0 twice and |0 - 0| < 20, so isColor. For
            ' (128, 128, 128): 118 > 128 fails, so isGrey. CInt on B keeps the Byte subtraction
            ' from underflowing.
            If aColor.R - 10 > aColor.B AndAlso aColor.R - 10 > aColor.G AndAlso Math.Abs(CInt(aColor.B) - aColor.G) < 20 Then
                FarbMode = GreyState.isColor
            Else
                FarbMode = GreyState.isGrey
            End If

        ElseIf isTypeVZ Then
            If BlockName2D.ToUpper.EndsWith("_SW") Then
                FarbMode = GreyState.isGrey
            Else
                FarbMode = GreyState.isColor
            End If
        End If
        Return FarbMode
    End Function
    'isFilterLayer-Abfrage --------------------------------------------------------------------
    ''' <summary>
    ''' check if a given LayerFilterStr (can be cleanout with wildcards) maches to the Layer of the symbol
    ''' </summary>
    ''' <param name="LayerFilterStr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function matchesLayerFilter(ByVal LayerFilterStr As String) As Boolean
        ' With "*" or "?" present, the filter is a VB Like pattern on the upper-cased names, so
        ' "vt_*" matches layer "VT_BM". Otherwise the names must be equal ignoring case, and other
        ' Like characters such as "#" or "[" are then compared literally.
        Dim isMatch As Boolean = False
        If LayerFilterStr.Contains("*") OrElse LayerFilterStr.Contains("?") Then
            If pGeom2D_Layer.ToUpper Like LayerFilterStr.ToUpper Then isMatch = True
        Else
            If pGeom2D_Layer.ToUpper = LayerFilterStr.ToUpper Then isMatch = True
        End If
        Return isMatch
    End Function
    ''' <summary>
    ''' change the Symbol/Layer to color; return value true if the change also represents in the drawing, false if still grey (Blockname fixed for VZ); isGrey-Mode gets resetted
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function convertToColor2D(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByVal HMapSymbolDir As String, ByVal TORTERIOAcadAppsPath As String, ByVal convertAllBmObjects As Boolean) As Boolean
        ' Returns False when TrAct is Nothing or an exception is caught. BM objects always return
        ' True on normal completion, even if nothing changed. Symbols return True only when the
        ' block reference was really switched to the color definition.
        Dim RetVal As Boolean = False

        Try

            If Not (TrAct Is Nothing) Then
                If isTypeBM Then

                    'BM 
                    If convertAllBmObjects Then

                        'all BM-Objects with this ID
                        Dim VerkehrBMObj As VerkehrObj_BMBase = CType(Me, VerkehrObj_BMBase)
                        ' Each object from the selection is wrapped in a temporary object and
                        ' converted alone with convertAllBmObjects False, so the call never
                        ' recurses more than one level. Only entities that read as grey are
                        ' touched.
                        Dim AllBMObjects As SelectionSet = VerkehrBMObj.getAllObjects(AcadDoc.Editor)
                        If Not (AllBMObjects Is Nothing) AndAlso AllBMObjects.GetObjectIds.Length > 0 Then

                            For Each ObjID As ObjectId In AllBMObjects.GetObjectIds
                                Dim AcDbObj As Entity = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, ObjID, OpenMode.ForRead)
                                Dim VerkehrBmObjTemp As New VerkehrObj_BMBase(TrAct, AcDbObj)
                                If VerkehrBmObjTemp.isGreySymbol2D = GreyState.isGrey Then VerkehrBmObjTemp.convertToColor2D(AcadDoc, TrAct, HMapSymbolDir, TORTERIOAcadAppsPath, False)
                            Next

                        End If

                    Else

                        'just this one
                        If isGreySymbol2D() = GreyState.isGrey Then
                            Dim aLayerName As String = pGeom2D_Layer
                            ' Only the layer-name segment shown is swapped. A name without it
                            ' stays the same, and the entity is moved to the layer id that
                            ' createLayer returns for that name.
                            Dim NeuesFarbLayer As String = pGeom2D_Layer.Replace("_LP$_____$", "_LP$R____$")
                            Dim NeuesFarbLayerID As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, AcadDoc.Database, NeuesFarbLayer, 10, -1, 0, "", True, True, 0)

                            ' The entity is opened for write through the stored id, but
                            ' pGeom2D_Layer keeps the old name. resetColorMode2D would therefore
                            ' move the entity back.
                            Dim AcadDBEnt As Entity = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, pGeomObjID, OpenMode.ForWrite)
                            AcadDBEnt.LayerId = NeuesFarbLayerID
                        End If

                    End If

                    ' Set for every BM path, including when the object was not grey or the
                    ' selection was empty.
                    RetVal = True

                Else
                    'Symbol
                    If isGreySymbol2D() = GreyState.isGrey Then

                        ' Cuts the "_SW" suffix, e.g. "VT_VZ_MASTSICHT_SW" becomes
                        ' "VT_VZ_MASTSICHT".
                        Dim Color2DBlName As String = Left(BlockName2D, BlockName2D.Length - 3)

                        'exists blockdef already in drawing?
                        If Not (TORTERIOAcadConn.TORTERIOAcTools.BlockExistsInDocument(TrAct, AcadDoc, Color2DBlName)) Then

                            'no, then  search in symbolfiledir for a symbol definition
                            Dim Color2DBlNameFName As String = TORTERIOAcadConn.TORTERIOAcTools.BlockNameToFullName(TrAct, AcadDoc, Color2DBlName, {Replace(HMapSymbolDir, "<TORTERIOAcadAppsPath>", TORTERIOAcadAppsPath)}, True)

                            ' Nothing or a blank name means no file was found. A message is logged
                            ' and the swap below is skipped, because the definition is still
                            ' missing.
                            If Not (Color2DBlNameFName Is Nothing) AndAlso Color2DBlNameFName.Trim.Length > 0 Then

                                'symbol Definition found -> insert it
                                Dim ModelSpaceBlTR As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)
                                Dim Layer0ID As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.getLayerDef(TrAct, AcadDoc.Database, "0", OpenMode.ForRead).ObjectId
                                ' Inserting a reference at the origin on layer "0" brings the
                                ' block definition into the drawing. The reference only serves
                                ' that purpose and is erased right away.
                                Dim BrefID As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(TrAct, AcadDoc, ModelSpaceBlTR, Color2DBlNameFName, Point3d.Origin, Layer0ID, New Scale3d(1, 1, 1), 0, False)

                                'ensure to erase blref which is linked to a blockdef of any symbol file
                                If BrefID.IsValid Then
                                    TrAct.GetObject(BrefID, OpenMode.ForWrite).Erase()
                                Else
                                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Einfügen der Blockdefinition '" & Color2DBlNameFName & "'", "TORTERIO.HMap.HMapVerkDB2.VerkehrObjects.convertToColor2D", Nothing)
                                End If

                            Else

                                'keine Symboldef -> Kann nicht angewendet werden
                                TORTERIOTools.TORTERIOMessaging.MessageAdd("Kein FarbSymbol für '" & BlockName2D & "' in den Symbolpfaden gefunden", "TORTERIO.HMap.HMapVerkDB2.VerkehrObjects.convertToColor2D", Nothing)

                            End If

                        End If

                        'Blockdefinition jetzt in DWG? -> Block in der DWG austauschen
                        If TORTERIOAcadConn.TORTERIOAcTools.BlockExistsInDocument(TrAct, AcadDoc, Color2DBlName) Then
                            ' The second existence check covers both a definition that was already
                            ' there and one that was just imported. Only BlockTableRecord changes,
                            ' so position, scale and rotation stay as they were. pVerkehrBlockDef
                            ' is not updated, so BlockName2D still reports the grey name
                            ' afterwards.
                            Dim Symb As BlockReference = CType(TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, pGeomObjID, OpenMode.ForWrite), BlockReference)
                            Symb.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getBlockDef(TrAct, AcadDoc.Database, Color2DBlName, OpenMode.ForRead).ObjectId
                            RetVal = True
                        End If


                    End If

                End If

            End If

        Catch ex As System.Exception
            ' Any failure is only logged. RetVal keeps whatever value it had reached, and on a BM
            ' path that is still False.
            MessageAdd("Unbekannter Fehler bei setzen auf Farbe aufgetreten", "TORTERIO.HMap.HMapVerkDB2.VerkehrObjects.convertToColor2D", ex)
        End Try

        Return RetVal

    End Function

    ''' <summary>
    ''' Mirrors convertToColor2D in the opposite direction: BM layers get the other layer segment
    ''' and symbols get the "_SW" definition. Return values follow the same rules.
    ''' </summary>
    Public Function convertToGrey2D(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByVal HMapSymbolDir As String, ByVal TORTERIOAcadAppsPath As String, ByVal convertAllBmObjects As Boolean) As Boolean
        Dim RetVal As Boolean = False

        Try

            If Not (TrAct Is Nothing) Then
                If isTypeBM Then

                    'BM 
                    If convertAllBmObjects Then

                        'all BM-Objects with this ID
                        Dim VerkehrBMObj As VerkehrObj_BMBase = CType(Me, VerkehrObj_BMBase)
                        Dim AllBMObjects As SelectionSet = VerkehrBMObj.getAllObjects(AcadDoc.Editor)
                        If Not (AllBMObjects Is Nothing) AndAlso AllBMObjects.GetObjectIds.Length > 0 Then

                            For Each ObjID As ObjectId In AllBMObjects.GetObjectIds
                                Dim AcDbObj As Entity = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, ObjID, OpenMode.ForRead)
                                Dim VerkehrBmObjTemp As New VerkehrObj_BMBase(TrAct, AcDbObj)
                                ' Only entities that currently read as color are converted. Grey
                                ' ones and those of unknown state are left alone.
                                If VerkehrBmObjTemp.isGreySymbol2D = GreyState.isColor Then VerkehrBmObjTemp.convertToGrey2D(AcadDoc, TrAct, HMapSymbolDir, TORTERIOAcadAppsPath, False)
                            Next

                        End If


                    Else

                        'Just this one

                        'already grey -> do nothing
                        If isGreySymbol2D() = GreyState.isColor Then
                            Dim aLayerName As String = pGeom2D_Layer
                            ' The reverse of the segment swap in convertToColor2D. A layer name
                            ' without the segment stays the same.
                            Dim NeuesFarbLayer As String = pGeom2D_Layer.Replace("_LP$R____$", "_LP$_____$")
                            Dim NeuesFarbLayerID As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, AcadDoc.Database, NeuesFarbLayer, 252, -1, 0, "", True, True, 0)

                            ' As in the color conversion, the stored layer name is not refreshed
                            ' after the move.
                            Dim AcadDBEnt As Entity = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, pGeomObjID, OpenMode.ForWrite)
                            AcadDBEnt.LayerId = NeuesFarbLayerID
                        End If

                    End If

                    RetVal = True

                Else
                    If isGreySymbol2D() = GreyState.isColor Then

                        ' Appends the suffix, so "VT_VZ_MASTSICHT" becomes "VT_VZ_MASTSICHT_SW".
                        Dim Grey2DBlName As String = BlockName2D & "_SW"

                        'exists blockdef already in drawing?
                        If Not (TORTERIOAcadConn.TORTERIOAcTools.BlockExistsInDocument(TrAct, AcadDoc, Grey2DBlName)) Then

                            'no, then  search in symbolfiledir for a symbol definition
                            Dim Grey2DBlNameFName As String = TORTERIOAcadConn.TORTERIOAcTools.BlockNameToFullName(TrAct, AcadDoc, Grey2DBlName, {Replace(HMapSymbolDir, "<TORTERIOAcadAppsPath>", TORTERIOAcadAppsPath)}, True)

                            If Not (Grey2DBlNameFName Is Nothing) AndAlso Grey2DBlNameFName.Trim.Length > 0 Then

                                'symbol Definition found -> insert it
                                Dim ModelSpaceBlTR As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)
                                Dim Layer0ID As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.getLayerDef(TrAct, AcadDoc.Database, "0", OpenMode.ForRead).ObjectId
                                ' Same import trick as in convertToColor2D: a temporary reference
                                ' at the origin on layer "0" loads the grey definition.
                                Dim BrefID As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(TrAct, AcadDoc, ModelSpaceBlTR, Grey2DBlNameFName, Point3d.Origin, Layer0ID, New Scale3d(1, 1, 1), 0, False)

                                'ensure to erase blref which is linked to a blockdef of any symbol file
                                If BrefID.IsValid Then
                                    TrAct.GetObject(BrefID, OpenMode.ForWrite).Erase()
                                Else
                                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Einfügen der Blockdefinition '" & Grey2DBlNameFName & "'", "TORTERIO.HMap.HMapVerkDB2.VerkehrObjects.convertToGrey2D", Nothing)
                                End If

                            Else

                                'keine Symboldef -> Kann nicht angewendet werden
                                TORTERIOTools.TORTERIOMessaging.MessageAdd("Kein Grau-Symbol für '" & BlockName2D & "' in den Symbolpfaden gefunden", "TORTERIO.HMap.HMapVerkDB2.VerkehrObjects.convertToGrey2D", Nothing)

                            End If

                        End If

                        'Blockdefinition jetzt in DWG? -> Block in der DWG austauschen
                        If TORTERIOAcadConn.TORTERIOAcTools.BlockExistsInDocument(TrAct, AcadDoc, Grey2DBlName) Then
                            ' Swaps only the definition of the existing reference. The cached
                            ' block definition still names the color block.
                            Dim Symb As BlockReference = CType(TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, pGeomObjID, OpenMode.ForWrite), BlockReference)
                            Symb.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getBlockDef(TrAct, AcadDoc.Database, Grey2DBlName, OpenMode.ForRead).ObjectId
                            RetVal = True
                        End If


                    End If

                End If

            End If

        Catch ex As System.Exception
            ' Failures are logged and the method returns the value RetVal held when the exception
            ' occurred.
            MessageAdd("Unbekannter Fehler bei setzen auf Grau aufgetreten", "TORTERIO.HMap.HMapVerkDB2.VerkehrObjects.convertToGrey2D", ex)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Set the color mode to the default value when reading from DB / only to be used for readin operation
    ''' </summary>
    ''' <param name="AcadDoc"></param>
    ''' <param name="TrAct"></param>
    ''' <param name="HMapSymbolDir"></param>
    ''' <param name="TORTERIOAcadAppsPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function resetColorMode2D(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByVal HMapSymbolDir As String, ByVal TORTERIOAcadAppsPath As String) As Boolean
        ' Writes back the layer and block name captured at construction. That undoes earlier color
        ' or grey conversions, because those conversions never update the cached values. Returns
        ' True even when nothing needed changing, and False only when there is no transaction or
        ' an exception is caught.
        Dim retVal As Boolean = True

        If Not (TrAct Is Nothing) Then
            Try

                Dim AcadDBEnt As Entity = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, pGeomObjID, OpenMode.ForRead)

                'check Layer
                If AcadDBEnt.Layer <> pGeom2D_Layer Then
                    ' The entity is opened again for write only when the layer really differs, so
                    ' an unchanged entity is not modified. The layer comparison is case-sensitive.
                    Dim AcadDBEntWrite As Entity = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, pGeomObjID, OpenMode.ForWrite)
                    AcadDBEntWrite.Layer = pGeom2D_Layer
                End If

                'check BlockName
                If AcadDBEnt.GetType.Equals(GetType(BlockReference)) Then
                    ' Reached only when the entity's exact runtime type is BlockReference.
                    Dim AcadDBEntRefBL As BlockReference = AcadDBEnt
                    Dim ObjBlName As String = AcadDBEntRefBL.Name

                    ' The block names are compared ignoring case. On a mismatch the reference is
                    ' pointed back at the definition named by BlockName2D.
                    If ObjBlName.ToUpper <> BlockName2D.ToUpper Then
                        Dim AcadDBEntRefBLWrite As BlockReference = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, pGeomObjID, OpenMode.ForWrite)
                        AcadDBEntRefBLWrite.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getBlockDef(TrAct, AcadDoc.Database, BlockName2D, OpenMode.ForRead).ObjectId
                    End If

                End If

            Catch ex As System.Exception
                ' Changes made before the exception stay in the caller's transaction. Only the
                ' return value reports the failure.
                retVal = False
                MessageAdd("Unbekannter Fehler bei Zurücksetzen der Zeichnungsfarbe aufgetreten", "TORTERIO.HMap.HMapVerkDB2.VerkehrObjects.resetColor2D", ex)
            End Try

        Else
            ' Without a transaction nothing is read or written, and a message is logged.
            MessageAdd("Keine Transaction verfügbar", "TORTERIO.HMap.HMapVerkDB2.VerkehrObjects.resetColor2D", Nothing)
            retVal = False
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Picks the subclass in three stages. XData application names come first. Then, if nothing
    ''' matched, attribute tags decide. Finally a block without attributes is recognised by a
    ''' "VT_BM_" name. Returns Nothing when no rule matches.
    ''' </summary>
    Public Shared Function getVerkehrObj_from_AcadEnt(ByRef TrAct As Transaction, ByRef DbEnt As Entity) As VerkehrObj_Base
        Dim VerObj As VerkehrObj_Base = Nothing
        ' Both helpers return Nothing instead of an empty collection when they find nothing.
        Dim XDataAppNames As Collection = getXDataAppNames(DbEnt)
        Dim AttNames As Collection = getBlockAttNames(DbEnt, TrAct)
        Dim BlName As String = ""
        If TypeOf DbEnt Is BlockReference Then BlName = TORTERIOAcadConn.TORTERIOAcTools.getBlockName(TrAct, CType(DbEnt, BlockReference), True).ToUpper

        If Not (XDataAppNames Is Nothing) AndAlso XDataAppNames.Count > 0 Then
            ' Every application name is checked and a later match replaces an earlier one. An
            ' entity that carries both the area and the line prefix ends up as whichever comes
            ' last.
            For Each AppName As String In XDataAppNames
                If AppName.ToUpper.StartsWith("HMAPVERKEHRFLAECHE$") Then
                    VerObj = New VerkehrObj_BMFlaeche(TrAct, DbEnt)

                ElseIf AppName.ToUpper.StartsWith("HMAPVERKEHRLINIE$") Then
                    VerObj = New VerkehrObj_BMLinie(TrAct, DbEnt)

                ElseIf AppName.ToUpper.StartsWith("HMAP_BODENMARKIERUNG") Then
                    VerObj = New VerkehrObj_BMBase(TrAct, DbEnt)
                End If
            Next
        End If

        ' The ElseIf below belongs to this If. The "VT_BM_" name rule is therefore reached only
        ' for blocks that have no attributes.
        If VerObj Is Nothing AndAlso Not (AttNames Is Nothing) AndAlso AttNames.Count > 0 Then
            Dim isVzMasterSicht As Boolean = False
            Dim hasBL_MAST As Boolean = False
            Dim hasMast_Id As Boolean = False
            Dim hasDateStart As Boolean = False
            Dim hasDateEnd As Boolean = False
            Dim hasVzDBID As Boolean = False
            Dim hasVzDBID_Str As Boolean = False

            ' The first five tags match by prefix ignoring case. "DB_ID" and "DB_IDSTR" must match
            ' exactly, including case, because the stored tags keep their original case and are
            ' only trimmed.
            For Each AttName As String In AttNames
                If AttName.ToUpper.StartsWith("$BLINSLINE_MASTSICHT;") Then
                    isVzMasterSicht = True
                ElseIf AttName.ToUpper.StartsWith("$BLINSLINE_MAST;") Then
                    hasBL_MAST = True
                ElseIf AttName.ToUpper.StartsWith("MAST_ID") Then
                    hasMast_Id = True
                ElseIf AttName.ToUpper.StartsWith("DATE_START") Then
                    hasDateStart = True
                ElseIf AttName.ToUpper.StartsWith("DATE_END") Then
                    hasDateEnd = True
                ElseIf AttName = "DB_ID" Then
                    hasVzDBID = True
                ElseIf AttName = "DB_IDSTR" Then
                    hasVzDBID_Str = True
                End If
            Next

            ' All four tags are required. Priority then runs from the MASTSICHT insert-line tag,
            ' to the MAST tag or the block name, to MAST_ID, and finally to the point type.
            If hasDateStart AndAlso hasDateEnd AndAlso hasVzDBID AndAlso hasVzDBID_Str Then
                If isVzMasterSicht Then
                    VerObj = New VerkehrObj_VZ(TrAct, DbEnt)
                ElseIf hasBL_MAST OrElse BlName = "VT_VZ_MASTSICHT" OrElse BlName = "VT_VZ_MASTSICHT_SW" Then
                    VerObj = New VerkehrObj_Betrachtung(TrAct, DbEnt)
                ElseIf hasMast_Id Then
                    VerObj = New VerkehrObj_Mast(TrAct, DbEnt)
                Else
                    VerObj = New VerkehrObj_BMPoint(TrAct, DbEnt)
                End If

            ElseIf BlName = "VT_VZ_MASTSICHT" OrElse BlName = "VT_VZ_MASTSICHT_SW" Then
                ' A block with one of these two names becomes this type even when its date and ID
                ' attributes are missing.
                VerObj = New VerkehrObj_Betrachtung(TrAct, DbEnt)

            ElseIf hasVzDBID AndAlso hasVzDBID_Str Then
                VerObj = New VerkehrObj_BMPoint(TrAct, DbEnt, True)

            End If

        ElseIf VerObj Is Nothing AndAlso Not DbEnt Is Nothing AndAlso TypeOf DbEnt Is BlockReference Then

            ' Like with a trailing "*" is a prefix match on the upper-cased name.
            If CType(DbEnt, BlockReference).Name.ToUpper Like "VT_BM_*" Then
                VerObj = New VerkehrObj_BMPoint(TrAct, DbEnt, True)

            End If

        End If


        Return VerObj
    End Function

#End Region

#Region "Helper-Funcs"

    ''' <summary>
    ''' Returns the unrotated [width, height] rounded to four decimals. A 2 by 1 block rotated 90°
    ''' has rotated extents of 1 by 2 but gives [2, 1] here. On an exception a warning is logged and
    ''' [0, 0] is returned.
    ''' </summary>
    Friend Shared Function getBlockRefSize(ByRef BlRef As BlockReference) As Double()
        Dim Size(1) As Double
        Try
            'make a reference to the blockdef of the blockref
            Dim TempBlRef As New BlockReference(Point3d.Origin, BlRef.BlockTableRecord)

            ' The transform is copied first and the rotation reset afterwards. Doing it the other
            ' way round would bring the original rotation back through the transform.
            TempBlRef.BlockTransform = BlRef.BlockTransform

            'make rotation zero in helper object because we need the unrotated boundary size
            TempBlRef.Rotation = 0

            'get extents and make them 2D (only X,Y)
            Dim Extents As Extents3d = TempBlRef.GeometricExtents

            ' Rounding to four decimals removes floating-point noise from the extents arithmetic.
            Size(0) = Math.Round(Extents.MaxPoint.X - Extents.MinPoint.X, 4)
            Size(1) = Math.Round(Extents.MaxPoint.Y - Extents.MinPoint.Y, 4)

            TempBlRef.Dispose()

        Catch ex As System.Exception
            ' getBlockName is called with Nothing as the transaction, because no transaction is
            ' available in this helper.
            MessageAdd("Fehler bei Extentsermittlung bei Block '" & TORTERIOAcadConn.TORTERIOAcTools.getBlockName(Nothing, BlRef, True) & "'", "TORTERIO.HMap.HMapVerkDB2.VerkehrObj_Base.getBlockRefSize", ex, MsgTypes.W)
        End Try

        Return Size
    End Function

    ''' <summary>
    ''' Uses each tag, trimmed and upper-cased, as the key, so tags that differ only in case or
    ''' surrounding spaces are kept once. The stored values keep their original case.
    ''' </summary>
    Private Shared Function getBlockAttNames(ByRef DbEnt As Entity, ByRef TrAct As Transaction) As Collection
        Dim AllAttNames As Collection = Nothing
        ' Only entities whose exact type is BlockReference are inspected. Anything else returns
        ' Nothing.
        If DbEnt.GetType.Equals(GetType(BlockReference)) Then
            Dim DbBlRef As BlockReference = DbEnt
            If Not (DbBlRef.AttributeCollection Is Nothing) AndAlso DbBlRef.AttributeCollection.Count > 0 Then

                For Each AttRefObjID As ObjectId In DbBlRef.AttributeCollection
                    If AttRefObjID.IsValid AndAlso Not (AttRefObjID.IsErased) Then
                        Dim AcDbObj As AttributeReference = TORTERIOAcadConn.TORTERIOAcTools.getEntityByObjectID(TrAct, AttRefObjID, OpenMode.ForRead)

                        If AllAttNames Is Nothing Then AllAttNames = New Collection
                        ' Contains is checked before Add, because adding an existing key to a
                        ' Collection throws.
                        If Not (AllAttNames.Contains(AcDbObj.Tag.Trim.ToUpper)) Then AllAttNames.Add(AcDbObj.Tag.Trim, AcDbObj.Tag.Trim.ToUpper)
                    End If
                Next

            End If
        End If

        Return AllAttNames
    End Function
    ''' <summary>
    ''' Collects only application names that start with one of the two prefixes. Each name is stored
    ''' with itself as the key.
    ''' </summary>
    Private Shared Function getXDataAppNames(ByRef Ent As Entity) As Collection
        Dim AllAppNames As New Collection
        If Not (Ent Is Nothing) AndAlso Not (Ent.XData Is Nothing) AndAlso Ent.XData.AsArray.GetUpperBound(0) >= 0 Then

            'all entries get the AppIDs
            For Each aTypedValue As TypedValue In Ent.XData.AsArray
                If aTypedValue.TypeCode = DxfCode.ExtendedDataRegAppName Then
                    If aTypedValue.Value.ToString.ToUpper.StartsWith("HMAPVERKEHR") Then
                        AllAppNames.Add(aTypedValue.Value.ToString, aTypedValue.Value.ToString)
                    ElseIf aTypedValue.Value.ToString.ToUpper.StartsWith("HMAP_BODENMARKIERUNG") Then
                        AllAppNames.Add(aTypedValue.Value.ToString, aTypedValue.Value.ToString)
                    End If
                End If
            Next

        End If

        ' An empty result becomes Nothing, so callers can use a single Nothing test for "no
        ' application names".
        If AllAppNames.Count = 0 Then AllAppNames = Nothing
        Return AllAppNames
    End Function


    ''' <summary>
    ''' Moves the given ids within the model-space draw order. The bottom list is applied before the
    ''' top list, so an id found in both ends up on top. The method does nothing when both lists are
    ''' Nothing or empty.
    ''' </summary>
    Friend Shared Sub setDrawOrder(ByRef AcadDocDB As Database, ByRef TrAct As Transaction, ByRef ObjsToTop As ObjectIdCollection, ByRef ObjsToBottom As ObjectIdCollection)

        ' AndAlso binds tighter than OrElse, so this reads as "top list not empty, or bottom list
        ' not empty".
        If Not (ObjsToTop Is Nothing) AndAlso ObjsToTop.Count > 0 OrElse Not (ObjsToBottom Is Nothing) AndAlso ObjsToBottom.Count > 0 Then

            Try
                Dim ModelSpaceBlTR As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDocDB, OpenMode.ForRead)
                ' Model space was opened for read, so UpgradeOpen is needed before the extension
                ' dictionary can be created.
                If Not ModelSpaceBlTR.ExtensionDictionary.IsValid Then
                    ModelSpaceBlTR.UpgradeOpen()
                    ModelSpaceBlTR.CreateExtensionDictionary()
                End If
                Dim ExtDict As DBDictionary = TrAct.GetObject(ModelSpaceBlTR.ExtensionDictionary, OpenMode.ForRead)

                If Not ExtDict Is Nothing Then
                    ' DrawOrderTableId makes the "ACAD_SORTENTS" table when the drawing has none yet.
                    Dim SortTable As DrawOrderTable = TrAct.GetObject(ModelSpaceBlTR.DrawOrderTableId, OpenMode.ForWrite)
                    If Not SortTable Is Nothing Then
                        ' MoveToBottom runs first so that a following MoveToTop takes priority for
                        ' shared ids.
                        If Not (ObjsToBottom Is Nothing) AndAlso ObjsToBottom.Count > 0 Then SortTable.MoveToBottom(ObjsToBottom)
                        If Not (ObjsToTop Is Nothing) AndAlso ObjsToTop.Count > 0 Then SortTable.MoveToTop(ObjsToTop)
                        SortTable = Nothing
                    End If
                    ExtDict.Dispose()
                    ExtDict = Nothing
                End If

            Catch ex As System.Exception
                ' A draw-order failure is logged only as a warning and does not stop the caller.
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Error setting draworder", "HMapVerkDB2.VerkehrObj_Base.setDrawOrder", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.W)
            End Try

        End If
    End Sub

#End Region

End Class
