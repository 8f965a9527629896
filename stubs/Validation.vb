' Stand-in for the instrument application's validation types (Framework.Common): the exception a
' rejected setting throws, and the limits that ValidDataCheck reports.

Imports System.Runtime.Serialization

Namespace Framework.Common

    <Serializable()> _
    Public Class ODAValidationException
        Inherits ApplicationException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class

    Public Class clsValidateParams
        Public Property LimitMin As Double
        Public Property LimitMax As Double
        Public Property DefaultValue As Double

        Public Sub New(ByVal min As Double, ByVal max As Double, ByVal defaultValue As Double)
            LimitMin = min
            LimitMax = max
            Me.DefaultValue = defaultValue
        End Sub

        ' Throws for a value outside the limits, before the caller stores it.
        Public Function Check(ByVal value As Double, ByVal name As String) As Double
            If value < LimitMin OrElse value > LimitMax Then
                Throw New ODAValidationException(name & " " & value & " is outside " & LimitMin & " to " & LimitMax & ".")
            End If
            Return value
        End Function
    End Class

    Public Class clsValidateParamsInt
        Public Property LimitMin As Integer
        Public Property LimitMax As Integer
        Public Property DefaultValue As Integer

        Public Sub New(ByVal min As Integer, ByVal max As Integer, ByVal defaultValue As Integer)
            LimitMin = min
            LimitMax = max
            Me.DefaultValue = defaultValue
        End Sub
    End Class

End Namespace
