Namespace OOCConfig

    Partial Public Class OOCConfigData

        ''' <summary>
        ''' Common part of the configuration rows: ID, name, description and the node that shows
        ''' the row in the palette's object tree.
        ''' </summary>
        Public Class OOCBaseClass
            Inherits Global.TORTERIO.OOC.TORTERIOTypeDescVIDBase

            ''' <summary>
            ''' Geometry kinds a theme's definition type (OOCTheme.OOCDefThemeType "ID") can name.
            ''' A polygon theme (3) takes closed lines.
            ''' </summary>
            Public Enum GeomType As Integer
                Point = 1
                Line = 2
                LineClosed = 3
                Poly = 4
                PolyLine = 5
                PolyLineClosed = 6
                Anno = 7
            End Enum

            Public Property ID As Integer
            Public Property Name As String = ""
            Public Property Description As String = ""
            ''' <summary>The tree node of the row (its Parent is the group node).</summary>
            Public Property Node As System.Windows.Forms.TreeNode
        End Class

        ''' <summary>
        ''' A theme (GIS layer): the kind of geometry, the drawing layer and the default object
        ''' (the object of islands).
        ''' </summary>
        Public Class OOCTheme
            Inherits OOCBaseClass

            ''' <summary>The temporary polygon theme used while splitting areas.</summary>
            Public Shared Property TempThemePoly As OOCTheme

            ''' <summary>1 point, 2 line, 3 polygon (DefThemeType).</summary>
            Public Property DefThemeTypeVID As Integer
            ''' <summary>Value-list row of the theme's definition type; its "ID" is a GeomType.</summary>
            Public Property OOCDefThemeType As TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc
            Public Property OOCLayerName As String = ""
            Public Property DefaultObjectVID As Integer
            Public Property DefaultObject As OOCObject
        End Class

        ''' <summary>
        ''' An object type of a theme: its attributes, sub-objects and draw functions.
        ''' </summary>
        Public Class OOCObject
            Inherits OOCBaseClass

            ''' <summary>The object given to islands of the temporary polygon theme.</summary>
            Public Shared Property TempObjectIsland As OOCObject
            ''' <summary>The object given to assigned areas of the temporary polygon theme.</summary>
            Public Shared Property TempObjectPolyAssigned As OOCObject

            ''' <summary>The configuration the object belongs to.</summary>
            Public Property OOCConfigData As Global.TORTERIO.OOC.OOCConfig.OOCConfigData
            Public Property OOCTheme As OOCTheme
            Public Property ThemeVID As Integer
            ''' <summary>Sub-objects (OOCObject, 1-based); Nothing when there are none.</summary>
            Public Property OOCSubObjects As Microsoft.VisualBasic.Collection
            Public Property HoldsSubObjectsSameTheme As Boolean
            Public Property HoldsSubObjectsOtherThemes As Boolean

            ''' <summary>OOCObjectAttribute items keyed "TORTERIOKey_" &amp; Name.</summary>
            Friend pOOCAttributeColl As New Microsoft.VisualBasic.Collection
            ''' <summary>OOCObjectDrawFunc items keyed by ID.ToString.</summary>
            Friend pOOCDrawFuncColl As New Microsoft.VisualBasic.Collection

            ''' <summary>
            ''' The attribute definitions of the object (OOCObjectAttribute keyed
            ''' "TORTERIOKey_" &amp; Name); with IncludeSubObjects those of the sub-objects too.
            ''' </summary>
            Public ReadOnly Property OOCAttributeColl(Optional ByVal IncludeSubObjects As Boolean = False) As Microsoft.VisualBasic.Collection
                Get
                    If Not IncludeSubObjects OrElse OOCSubObjects Is Nothing Then Return pOOCAttributeColl
                    ' The sub-objects' attributes are keyed as the geometry's attributes name them:
                    ' "TORTERIOKey_" & SubObjPrefix & SubObjSep & sub-object ID & SubObjSep & name.
                    Dim AttColl As New Microsoft.VisualBasic.Collection
                    For Each Att As OOCObjectAttribute In pOOCAttributeColl
                        AttColl.Add(Att, "TORTERIOKey_" & CStr(Att("Name")))
                    Next
                    For Each SubObj As OOCObject In OOCSubObjects
                        For Each Att As OOCObjectAttribute In SubObj.OOCAttributeColl(False)
                            Dim Key As String = "TORTERIOKey_" & OOCAcad.OOCGeomInfo.SubObjPrefix & OOCAcad.OOCGeomInfo.SubObjSep & SubObj.ID.ToString & OOCAcad.OOCGeomInfo.SubObjSep & CStr(Att("Name"))
                            If Not AttColl.Contains(Key) Then AttColl.Add(Att, Key)
                        Next
                    Next
                    Return AttColl
                End Get
            End Property

            ''' <summary>
            ''' The draw functions of the object (OOCObjectDrawFunc keyed by ID.ToString); with
            ''' IncludeSubObjects those of the sub-objects too.
            ''' </summary>
            Public ReadOnly Property OOCDrawFuncColl(Optional ByVal IncludeSubObjects As Boolean = False) As Microsoft.VisualBasic.Collection
                Get
                    If Not IncludeSubObjects OrElse OOCSubObjects Is Nothing Then Return pOOCDrawFuncColl
                    Dim DrawFuncColl As New Microsoft.VisualBasic.Collection
                    For Each DrawFunc As OOCObjectDrawFunc In pOOCDrawFuncColl
                        DrawFuncColl.Add(DrawFunc, DrawFunc.ID.ToString)
                    Next
                    For Each SubObj As OOCObject In OOCSubObjects
                        For Each DrawFunc As OOCObjectDrawFunc In SubObj.OOCDrawFuncColl(False)
                            If Not DrawFuncColl.Contains(DrawFunc.ID.ToString) Then DrawFuncColl.Add(DrawFunc, DrawFunc.ID.ToString)
                        Next
                    Next
                    Return DrawFuncColl
                End Get
            End Property

            ''' <summary>Number of the object's attributes that all objects of the theme share.</summary>
            Public Function OOCAttributesGlobalCount(Optional ByVal IncludeSubObjects As Boolean = False) As Integer
                Dim GlobalCount As Integer = 0
                For Each Att As OOCObjectAttribute In OOCAttributeColl(IncludeSubObjects)
                    If CBool(Att("IsGlobal")) Then GlobalCount += 1
                Next
                Return GlobalCount
            End Function

            ''' <summary>Sets the attribute values back to the configured defaults.</summary>
            Public Sub resetAttValues()
                For Each Att As OOCObjectAttribute In pOOCAttributeColl
                    Att("ValDefault") = Att.ValDefaultConfig
                Next
            End Sub

            ''' <summary>
            ''' A copy of the object with copies of its attribute definitions, so that their
            ''' values can be changed without touching the configuration.
            ''' </summary>
            Public Function Clone() As OOCObject
                Dim tClone As OOCObject = CType(Me.MemberwiseClone(), OOCObject)
                tClone.pOOCAttributeColl = New Microsoft.VisualBasic.Collection
                For Each tAtt As OOCObjectAttribute In pOOCAttributeColl
                    tClone.pOOCAttributeColl.Add(tAtt.Clone(), "TORTERIOKey_" & CStr(tAtt.Item("Name")))
                Next
                Return tClone
            End Function
        End Class

        ''' <summary>
        ''' An attribute definition of an object; its fields ("Name", "ValDefault", ...) are read
        ''' and written by name.
        ''' </summary>
        Public Class OOCObjectAttribute
            Private pValues As New System.Collections.Hashtable(System.StringComparer.OrdinalIgnoreCase)

            Default Public Property Item(ByVal Key As String) As Object
                Get
                    Return pValues(Key)
                End Get
                Set(ByVal value As Object)
                    pValues(Key) = value
                End Set
            End Property

            ''' <summary>The value "ValDefault" as the configuration gives it (resetAttValues restores it).</summary>
            Public Property ValDefaultConfig As Object

            ''' <summary>A copy with its own field values.</summary>
            Public Function Clone() As OOCObjectAttribute
                Dim tClone As New OOCObjectAttribute
                tClone.pValues = CType(pValues.Clone(), System.Collections.Hashtable)
                tClone.ValDefaultConfig = ValDefaultConfig
                Return tClone
            End Function
        End Class

        ''' <summary>A display representation (a set of draw functions drawn together).</summary>
        Public Class OOCDispRep
            Inherits OOCBaseClass

            ''' <summary>The display scale (OOCDispScaleColl key) a drawing starts with.</summary>
            Public Property DispScaleVID As Integer
            ''' <summary>1 when a drawing starts with the representation drawn, else 0.</summary>
            Public Property Active As Integer
            ''' <summary>True when the representation serves the exchange only.</summary>
            Public Property IsForExchange As Boolean
        End Class

        ''' <summary>The display representation as an object's draw function refers to it.</summary>
        Public Class OOCObjectDispRep
            Inherits OOCDispRep
        End Class

        ''' <summary>
        ''' A display scale; its fields are read by name: "ID" and "DispScale" (the scale number).
        ''' </summary>
        Public Class OOCDispScale
            Inherits TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc
        End Class

    End Class

End Namespace
