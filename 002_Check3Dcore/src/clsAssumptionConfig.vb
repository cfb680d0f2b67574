''' <summary>
''' Lists the eight on/off combinations of three calibration flags (principal point, radial
''' distortion, tangential) in one lazily built shared list, and converts between a combination and
''' its index 0–7.
''' </summary>
Public Class clsAssumptionConfig

    Public IsCalcPrincipalPoint As Boolean
    Public IsCalcRadialDistortion As Boolean
    Public IsCalcTangential As Boolean

    Public Sub New()

    End Sub

    Public Sub New(ByVal IsCalcPrincipalPoint As Boolean, ByVal IsCalcRadialDistortion As Boolean, ByVal IsCalcTangential As Boolean)
        Me.IsCalcPrincipalPoint = IsCalcPrincipalPoint
        Me.IsCalcRadialDistortion = IsCalcRadialDistortion
        Me.IsCalcTangential = IsCalcTangential
    End Sub

    Private Shared _AllAssumptions As List(Of clsAssumptionConfig)

    Public Shared ReadOnly Property AllAssumptions As List(Of clsAssumptionConfig)
        Get
            If _AllAssumptions Is Nothing Then
                _AllAssumptions = New List(Of clsAssumptionConfig)
                ' Tangential is the outer loop and principal point the inner, so index bit 0 is
                ' principal point, bit 1 radial and bit 2 tangential; e.g. index 5 (binary 101)
                ' has principal point and tangential on and radial off.
                For Tangential = 0 To 1
                    For RadDist = 0 To 1
                        For PrinciPoint = 0 To 1
                            Dim a As New clsAssumptionConfig(PrinciPoint, RadDist, Tangential)
                            _AllAssumptions.Add(a)
                        Next
                    Next
                Next
            End If
            Return _AllAssumptions
        End Get
    End Property

    ' brute..
    Public Shared Function AssumptionFromIndex(ByVal index) As clsAssumptionConfig
        ' Returns the shared list entry itself, so changing its fields changes that index for
        ' every caller.
        Return AllAssumptions(index)
    End Function

    Public Shared Function IndexFromAssumption(ByVal _assumption As clsAssumptionConfig) As Integer?
        ' All eight combinations are in the list, so any non-null argument finds a match.
        For i = 0 To 7
            If AllAssumptions(i).IsCalcPrincipalPoint = _assumption.IsCalcPrincipalPoint _
               AndAlso AllAssumptions(i).IsCalcRadialDistortion = _assumption.IsCalcRadialDistortion _
               AndAlso AllAssumptions(i).IsCalcTangential = _assumption.IsCalcTangential Then

                Return i
            End If
        Next
        Return Nothing
    End Function
End Class
