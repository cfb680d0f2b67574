' Converts rigid transforms between Emgu CV rotation/translation matrices, WPF Matrix3D and a 4x4
' Emgu matrix that puts the homogeneous 1 first. In the 4x4 form, column vectors [1,x,y,z] are
' multiplied from the left: column 0 below row 0 holds the translation and rows/columns 1–3 hold
' the rotation, so M·v gives R·p + t. Matrix3D follows WPF's row-vector convention, so its 3x3
' block is stored as the transpose of that rotation and its offsets hold the translation.
' Matrix4x4FromMatrix3D and Matrix3DFromMatrix4x4 swap between the two forms, InvertMatrix4x4 and
' Multiply4x4byPoint3D work on the 4x4 form, and the last two functions pull its parts back out.
Imports Emgu.CV
Imports Emgu.Util
Imports Emgu.CV.Structure
Imports System.Drawing
Imports System.Windows.Media.Media3D
Imports System.Windows.Media

Public Class clsMatrixHelper

    ''' <summary>
    ''' Takes R as 3x3 and T as 3x1; writing R(j,i) into Mij transposes R, so WPF's point·matrix
    ''' product applies R and then adds T.
    ''' </summary>
    Public Shared Function Matrix3DFromEMGUMatricesRT(ByVal R As Matrix(Of Double), ByVal T As Matrix(Of Double)) As Matrix3D

        Dim _3DMatrix As New Matrix3D()

        _3DMatrix.OffsetX = T(0, 0)
        _3DMatrix.OffsetY = T(1, 0)
        _3DMatrix.OffsetZ = T(2, 0)

        _3DMatrix.M11 = R(0, 0)
        _3DMatrix.M12 = R(1, 0)
        _3DMatrix.M13 = R(2, 0)
        _3DMatrix.M21 = R(0, 1)
        _3DMatrix.M22 = R(1, 1)
        _3DMatrix.M23 = R(2, 1)
        _3DMatrix.M31 = R(0, 2)
        _3DMatrix.M32 = R(1, 2)
        _3DMatrix.M33 = R(2, 2)

        Return _3DMatrix

    End Function

    Public Shared Function Matrix3DFromEMGUMatricesRTGeneral(ByVal ExtParams As Emgu.CV.ExtrinsicCameraParameters) As Matrix3D

        ' Invert the matrix

        Dim RMatrix As Emgu.CV.Matrix(Of Double) = ExtParams.RotationVector.RotationMatrix
        ' A copy (times 1), so the negation below leaves the caller's translation unchanged.
        Dim TMatrix As Emgu.CV.Matrix(Of Double) = ExtParams.TranslationVector.Mul(1.0)

        ' Invert the Rotation Matrix
        Dim InvRMatrix As New Emgu.CV.Matrix(Of Double)(3, 3)
        ' LU inversion of a rotation gives its transpose up to rounding; the result is laid into
        ' the Matrix3D transposed, as the rotation is in Matrix3DFromEMGUMatricesRT.
        CvInvoke.cvInvert(RMatrix.Ptr, InvRMatrix.Ptr, Emgu.CV.CvEnum.SOLVE_METHOD.CV_LU)

        ' Negate the translation
        For i As Integer = 0 To 2
            TMatrix.Data(i, 0) = -TMatrix.Data(i, 0)
        Next

        ' Here we create the actual translation/rotation/matrix that adjusts the overal position of all the markers.
        Dim _3DMatrix As New Matrix3D()
        _3DMatrix.OffsetX = TMatrix.Data(0, 0)
        _3DMatrix.OffsetY = TMatrix.Data(1, 0)
        _3DMatrix.OffsetZ = TMatrix.Data(2, 0)
        _3DMatrix.M11 = InvRMatrix.Data(0, 0)
        _3DMatrix.M12 = InvRMatrix.Data(1, 0)
        _3DMatrix.M13 = InvRMatrix.Data(2, 0)
        _3DMatrix.M21 = InvRMatrix.Data(0, 1)
        _3DMatrix.M22 = InvRMatrix.Data(1, 1)
        _3DMatrix.M23 = InvRMatrix.Data(2, 1)
        _3DMatrix.M31 = InvRMatrix.Data(0, 2)
        _3DMatrix.M32 = InvRMatrix.Data(1, 2)
        _3DMatrix.M33 = InvRMatrix.Data(2, 2)

        Return _3DMatrix

    End Function

    Public Shared Function Matrix4x4FromMatrix3D(ByVal input As Matrix3D) As Matrix(Of Double)

        Dim m As New Matrix(Of Double)(4, 4)

        ' Row 0 keeps the leading homogeneous 1 unchanged when the matrix multiplies [1,x,y,z].
        m.Data(0, 0) = 1
        m.Data(0, 1) = 0
        m.Data(0, 2) = 0
        m.Data(0, 3) = 0

        m.Data(1, 0) = input.OffsetX
        m.Data(2, 0) = input.OffsetY
        m.Data(3, 0) = input.OffsetZ

        ' The Matrix3D block is read back transposed, so rows 1–3 hold the rotation that acts on
        ' column vectors; e.g. identity rotation with offset (5,0,0) maps point (1,2,3) to (6,2,3)
        ' in Multiply4x4byPoint3D.
        m.Data(1, 1) = input.M11
        m.Data(1, 2) = input.M21
        m.Data(1, 3) = input.M31

        m.Data(2, 1) = input.M12
        m.Data(2, 2) = input.M22
        m.Data(2, 3) = input.M32

        m.Data(3, 1) = input.M13
        m.Data(3, 2) = input.M23
        m.Data(3, 3) = input.M33

        Return m

    End Function

    ''' <summary>
    ''' Reverses Matrix4x4FromMatrix3D. Row 0 of the input is not read.
    ''' </summary>
    Public Shared Function Matrix3DFromMatrix4x4(ByVal input As Matrix(Of Double)) As Matrix3D
        Dim _3DMatrix As New Matrix3D()

        _3DMatrix.OffsetX = input.Data(1, 0)
        _3DMatrix.OffsetY = input.Data(2, 0)
        _3DMatrix.OffsetZ = input.Data(3, 0)

        _3DMatrix.M11 = input.Data(1, 1)
        _3DMatrix.M12 = input.Data(2, 1)
        _3DMatrix.M13 = input.Data(3, 1)

        _3DMatrix.M21 = input.Data(1, 2)
        _3DMatrix.M22 = input.Data(2, 2)
        _3DMatrix.M23 = input.Data(3, 2)

        _3DMatrix.M31 = input.Data(1, 3)
        _3DMatrix.M32 = input.Data(2, 3)
        _3DMatrix.M33 = input.Data(3, 3)

        Return _3DMatrix
    End Function

    Public Shared Function InvertMatrix4x4(ByVal input As Matrix(Of Double)) As Matrix(Of Double)
        Dim Origin As Matrix(Of Double)
        Dim m As New Matrix(Of Double)(4, 4)

        m.Data(0, 0) = 1
        m.Data(0, 1) = 0
        m.Data(0, 2) = 0
        m.Data(0, 3) = 0

        Origin = OriginOffsetFrom4x4(input)
        Dim Rotation As Matrix(Of Double) = RotationMatrixFrom4x4(input)
        ' The transpose serves as the inverse, which holds only when the block is an orthonormal
        ' rotation with no scale or shear.
        Dim InvertARotation = Rotation.Transpose
        ' transpose..

        Dim NOrigin As Matrix(Of Double) = InvertARotation * Origin

        ' For p' = R·p + t the inverse is p = Rᵀ·p' − Rᵀ·t, so the new translation is −Rᵀ·t; e.g.
        ' identity rotation with offset (5,0,0) inverts to offset (−5,0,0).
        m.Data(1, 0) = -1 * NOrigin.Data(0, 0)
        m.Data(2, 0) = -1 * NOrigin.Data(1, 0)
        m.Data(3, 0) = -1 * NOrigin.Data(2, 0)


        m.Data(1, 1) = InvertARotation.Data(0, 0)
        m.Data(1, 2) = InvertARotation.Data(0, 1)
        m.Data(1, 3) = InvertARotation.Data(0, 2)

        m.Data(2, 1) = InvertARotation.Data(1, 0)
        m.Data(2, 2) = InvertARotation.Data(1, 1)
        m.Data(2, 3) = InvertARotation.Data(1, 2)

        m.Data(3, 1) = InvertARotation.Data(2, 0)
        m.Data(3, 2) = InvertARotation.Data(2, 1)
        m.Data(3, 3) = InvertARotation.Data(2, 2)


        Return m
    End Function

    Public Shared Function Multiply4x4byPoint3D(ByVal matrix As Matrix(Of Double), ByVal point As Media3D.Point3D) As Media3D.Point3D

        Dim v As New Matrix(Of Double)(4, 1)
        ' The 1 goes in slot 0 to pick up the translation column, and slot 0 of the result is
        ' dropped.
        v.Data(0, 0) = 1
        v.Data(1, 0) = point.X
        v.Data(2, 0) = point.Y
        v.Data(3, 0) = point.Z

        Dim result As Matrix(Of Double) = matrix * v
        Return New Media3D.Point3D(result.Data(1, 0), result.Data(2, 0), result.Data(3, 0))

    End Function

    Public Shared Function OriginOffsetFrom4x4(ByVal input As Matrix(Of Double)) As Matrix(Of Double)
        Dim m As New Matrix(Of Double)(3, 1)
        ' Reads the translation column written by Matrix4x4FromMatrix3D and InvertMatrix4x4 as a
        ' 3x1 vector.
        m.Data(0, 0) = input.Data(1, 0)
        m.Data(1, 0) = input.Data(2, 0)
        m.Data(2, 0) = input.Data(3, 0)

        Return m
    End Function

    Public Shared Function RotationMatrixFrom4x4(ByVal input As Matrix(Of Double)) As Matrix(Of Double)
        Dim m As New Matrix(Of Double)(3, 3)

        ' Copies rows and columns 1–3 without transposing, giving the rotation in column-vector
        ' form.
        m.Data(0, 0) = input.Data(1, 1)
        m.Data(0, 1) = input.Data(1, 2)
        m.Data(0, 2) = input.Data(1, 3)
        m.Data(1, 0) = input.Data(2, 1)
        m.Data(1, 1) = input.Data(2, 2)
        m.Data(1, 2) = input.Data(2, 3)
        m.Data(2, 0) = input.Data(3, 1)
        m.Data(2, 1) = input.Data(3, 2)
        m.Data(2, 2) = input.Data(3, 3)

        Return m
    End Function

End Class
