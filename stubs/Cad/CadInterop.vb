' Stand-in for the CAD program's interop types (Autodesk.AutoCAD.Interop), which are not here:
' the interfaces that the add-in casts a drawing's utility and entities to.
Namespace Autodesk.AutoCAD.Interop
    ''' <summary>A drawing's prompt helper.</summary>
    Public Interface IAcadUtility
        ''' <summary>Asks the user for a point, with a rubber band from Point when one is given.</summary>
        Function GetPoint(Point As Object, Prompt As Object) As Object
    End Interface
End Namespace

Namespace Autodesk.AutoCAD.Interop.Common
    ''' <summary>An entity of a drawing.</summary>
    Public Interface IAcadEntity
        ''' <summary>Gives the lower-left and upper-right corners of the entity's extent.</summary>
        Sub GetBoundingBox(ByRef MinPoint As Object, ByRef MaxPoint As Object)
    End Interface
End Namespace
