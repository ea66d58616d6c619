' Stand-in for the Visual Basic Power Packs printing library (Microsoft.VisualBasic.PowerPacks),
' which Mono does not ship: only the Printer's scale conversions that Prisalia calls.
Namespace Microsoft.VisualBasic.PowerPacks.Printing.Compatibility.VB6

    Public Class Printer
        ' How many of each VB6 scale mode make an inch: 1 twips, 2 points, 3 pixels (at 96 dpi),
        ' 4 characters (120 twips), 5 inches, 6 millimeters, 7 centimeters.
        Private Shared ReadOnly perInch As Single() = {1, 1440, 72, 96, 12, 1, 25.4F, 2.54F}

        Public Function ScaleX(ByVal width As Single, Optional ByVal fromScale As Short = 1, Optional ByVal toScale As Short = 1) As Single
            Return width / perInch(fromScale) * perInch(toScale)
        End Function

        Public Function ScaleY(ByVal height As Single, Optional ByVal fromScale As Short = 1, Optional ByVal toScale As Short = 1) As Single
            Return height / perInch(fromScale) * perInch(toScale)
        End Function
    End Class

End Namespace
