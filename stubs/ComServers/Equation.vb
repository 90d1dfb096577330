' Stand-in for the outside equation parser that SteamSystem.RunParseCalculations creates by
' ProgId. It evaluates plain arithmetic (numbers, + - * / and brackets) with the framework's own
' expression evaluator.
Imports System.Globalization
Imports System.Runtime.InteropServices

<ProgId("AspenTech.ATParse.clsEquation.38.0")>
Public Class Equation

    Public Property Equation As String
    Public Property Solution As Double

    Public Sub Solve()
        Using table As New DataTable()
            Solution = Convert.ToDouble(table.Compute(Equation, String.Empty), CultureInfo.InvariantCulture)
        End Using
    End Sub

End Class
