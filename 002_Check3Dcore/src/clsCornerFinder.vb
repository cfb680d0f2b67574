Imports Emgu.CV
Imports Emgu.CV.Structure
Imports Emgu.CV.CvEnum
Imports System.Drawing
Public Class clsCornerFinder
    ''' <summary>
    ''' Refines one checkerboard corner to sub-pixel accuracy. xt holds the initial estimate as two
    ''' values. wintx is the window half-width (window side 2*wintx+1) and must be at least 1, since
    ''' wintx = 0 makes every Gaussian weight 0/0 = NaN.
    ''' </summary>
    Public Shared Function Main(ByVal xt() As Double, ByVal emguImage As Image(Of Gray, Byte), ByVal wintx As Integer) As PointF

        Dim sw As New Stopwatch
        sw.Start()

        'swap the x and y co-ordinates of the initial estimate
        Dim p2src As List(Of Double) = xt.ToList
        ' Reversing swaps the pair, so index 0 becomes the row coordinate (checked against Height
        ' - 1 below) and index 1 the column; xt must hold exactly two values for this to act as a
        ' swap.
        p2src.Reverse()
        xt = p2src.ToArray

        Dim xc(0 To 1 + wintx * 2 - 1, 0 To 1 + wintx * 2 - 1) As Double
        Dim w(0 To 1 + wintx * 2 - 1) As Double
        Dim w2(0 To 1 + wintx * 2 - 1) As Double

        'ISOLATE THE GAUSSIAN MASK
        'The gaussian mask has to be generated, its like a window
        For i As Integer = 0 To 1 + wintx * 2 - 1
            ' Weight is 1 at the centre and falls to Exp(-1), about 0.37, at both edges; with
            ' wintx = 5, i = 0 gives Exp(-(-5/5)^2).
            w(i) = Math.Exp(-((i - wintx) / wintx) ^ 2)
            w2(i) = w(i)
        Next
        'creating 2dgaussian mask
        For i As Integer = 0 To 1 + wintx * 2 - 1
            For j As Integer = 0 To 1 + wintx * 2 - 1
                ' Outer product of the 1-D weights, so the mask is separable and xc(wintx, wintx)
                ' = 1.
                xc(j, i) = w(j) * w(i)
            Next
        Next
        '*****************************
        'constructing matrix p1,p2,K1,K2, 

        Dim p1(0 To 1 + wintx * 2 - 1, 0 To 1 + wintx * 2 - 1) As Double
        Dim p2(0 To 1 + wintx * 2 - 1, 0 To 1 + wintx * 2 - 1) As Double

        Dim K1(0 To 1 + wintx * 2 - 1, 0 To 1 + wintx * 2 - 1) As Double
        Dim K2(0 To 1 + wintx * 2 - 1, 0 To 1 + wintx * 2 - 1) As Double
        Dim K(0 To 1 + wintx * 2 - 1, 0 To 1 + wintx * 2 - 1) As Double
        'K1 is the matrix with respect to AX
        'K2 is the matrix with respect to AY
        ' matrix of pixel coordinates
        For i As Integer = 0 To 1 + wintx * 2 - 1

            For j As Integer = 0 To 1 + wintx * 2 - 1
                ' Offsets from the window centre, running from -wintx to wintx.
                p1(j, i) = j - wintx
                '     ^     ^   p1 and p2 are the location vectors
                p2(j, i) = i - wintx

                K(j, i) = p1(j, i) ^ 2 + p2(j, i) ^ 2

                ' The centre has zero squared distance; forcing it to 1 keeps the inversion below
                ' from dividing by zero.
                K(wintx, wintx) = 1.0#

                K(j, i) = 1 / K(j, i)

                ' K1 holds the second-index offset and K2 the first-index offset, matching the
                ' directions in which Gx and Gy are taken below.
                K1(j, i) = p2(j, i)
                'K1 is the matrix with respect to AX
                K2(j, i) = p1(j, i)
                '(j,i) values are same as row column values
            Next
        Next
        Dim outerCount As Integer, eps As Single, maxits As Integer, x1maxmin As Integer, x2maxmin As Integer, LoopCount As Single, EpsilonCount As Integer

        ' subpixex iterate

        eps = 0.005
        ' eps is in pixels: iteration stops once both coordinates move by no more than eps, or
        ' after maxits passes, in which case the last estimate is returned without error.
        maxits = 10
        x1maxmin = emguImage.Height - 1
        x2maxmin = emguImage.Width - 1

        ' With outerCount = 1 the outer loop runs exactly once.
        outerCount = 1
        Dim xkNEW(0 To 1) As Double
        For i As Integer = 0 To 1
            xkNEW(i) = xt(i)
        Next

        EpsilonCount = 0

        For iteration As Integer = 0 To outerCount - 1

            'xkNEW holds the kth estimate and is replaced by the (k+1)th estimate before the convergence test
            Dim epsilonvector As List(Of Single) = New List(Of Single)
            ' Seeded above eps so the While test passes on entry.
            epsilonvector.Add(eps + 1)
            LoopCount = 0
            While epsilonvector.Max() > eps AndAlso LoopCount < maxits

                Dim corner1 As Single = xkNEW(0)
                Dim corner2 As Single = xkNEW(1)
                Dim p11, p22 As Single

                ' grab pixel values and bilinear interpolate
                Dim gxWeights As Single()
                Dim gyWeights As Single()

                ' Nearest pixel, halves rounded away from zero, so alpha1 and alpha2 stay within
                ' -0.5 to 0.5.
                p11 = Math.Round(corner1, 0, MidpointRounding.AwayFromZero)
                p22 = Math.Round(corner2, 0, MidpointRounding.AwayFromZero)
                Dim alpha1, alpha2 As Single

                alpha1 = corner1 - p11
                alpha2 = corner2 - p22

                ' Three-tap interpolation kernel whose weights always sum to 1: alpha1 = 0.3 gives
                ' {0.3, 0.7, 0}, -0.2 gives {0, 0.8, 0.2}, and 0 gives {0, 1, 0}.
                If (alpha1 > 0) Then
                    gxWeights = New Single() {alpha1, 1 - alpha1, 0}
                Else
                    gxWeights = New Single() {0, 1 + alpha1, -alpha1}
                End If

                If (alpha2 > 0) Then
                    gyWeights = New Single() {alpha2, 1 - alpha2, 0}
                Else
                    gyWeights = New Single() {0, 1 + alpha2, -alpha2}
                End If

                Dim winxminf As Single
                Dim winxmaxf As Single
                Dim winyminf As Single
                Dim winymaxf As Single
                ' The patch reaches wintx + 2 pixels past the rounded centre so two one-pixel
                ' borders can be cropped later while leaving 2*wintx+1 samples; near an image edge
                ' it is slid inward at the same size.
                If (p11 - wintx - 2 < 0) Or (p11 + wintx + 2 > x1maxmin) Then
                    If (p11 - wintx - 2 < 0) Then
                        winxminf = 0
                        winxmaxf = 2 * wintx + 4
                    ElseIf (p11 + wintx + 2) > x1maxmin Then
                        winxmaxf = x1maxmin
                        winxminf = x1maxmin - 2 * wintx - 4
                    End If
                Else
                    winxminf = p11 - wintx - 2
                    winxmaxf = p11 + wintx + 2
                End If

                If (p22 - wintx - 2 < 0) Or (p22 + wintx + 2 > x2maxmin) Then
                    If (p22 - wintx - 2 < 0) Then
                        winyminf = 0
                        winymaxf = 2 * wintx + 4
                    ElseIf (p22 + wintx + 2) > x2maxmin Then
                        winymaxf = x2maxmin
                        winyminf = x2maxmin - 2 * wintx - 4
                    End If
                Else
                    winyminf = p22 - wintx - 2
                    winymaxf = p22 + wintx + 2
                End If

                ' Square with side 2*wintx+5, which conv2 and the gradient functions rely on
                ' because they read the size from the first dimension only. The first index runs
                ' along columns, the second along rows.
                Dim Iinterest(0 To winxmaxf - winxminf, 0 To winymaxf - winyminf) As Double

                For x As Integer = winxminf To winxmaxf
                    For y As Integer = winyminf To winymaxf
                        ' Emgu image data is indexed (row, column, channel); x ranges over rows
                        ' here.
                        Iinterest(y - winyminf, x - winxminf) = emguImage.ManagedArray(x, y, 0)
                    Next
                Next
                'convolving the interesting image with the GX and GY Gradient arrays of size 1,3,1
                Iinterest = conv2(Iinterest, gxWeights, False)
                ' With the previous call, resamples the patch so its centre sits on the fractional
                ' estimate: False shifts along rows by alpha1, True along columns by alpha2. Outer
                ' samples blend with zeros, hence the crop next.
                Iinterest = conv2(Iinterest, gyWeights, True)

                ' gradient image and clip bounds 
                Dim winxmax As Integer = (winxmaxf - winxminf) - 2
                Dim Icrop(0 To winxmax, 0 To winxmax) As Double
                For y As Integer = 1 To winxmax + 1
                    For x As Integer = 1 To winxmax + 1
                        Icrop(x - 1, y - 1) = Iinterest(x, y)
                    Next
                Next

                Iinterest = Icrop
                Icrop = Nothing
                ' After the second crop the side is 2*wintx+1, matching xc, K1 and K2 (11 for
                ' wintx = 5).
                winxmax -= 2

                'computing gradient vectors along x and y directions
                Dim Gx As Double(,) = Gradient2Dgx(Iinterest)
                ' Gx differentiates along the second index (rows), Gy along the first (columns).
                Dim Gy As Double(,) = Gradient2Dgy(Iinterest)
                '*****************************
                Dim Gxcrop(0 To winxmax, 0 To winxmax) As Double

                Dim Gycrop(0 To winxmax, 0 To winxmax) As Double

                Dim Ax2(0 To winxmax, 0 To winxmax) As Double
                Dim Ay2(0 To winxmax, 0 To winxmax) As Double

                Dim Axy(0 To winxmax, 0 To winxmax) As Double

                For y As Integer = 1 To winxmax + 1
                    For x As Integer = 1 To winxmax + 1
                        ' Drops the outer ring, where only one-sided differences were available.
                        Gxcrop(x - 1, y - 1) = Gx(x, y)
                        Gycrop(x - 1, y - 1) = Gy(x, y)
                    Next
                Next
                Gx = Gxcrop
                Gy = Gycrop
                Gxcrop = Nothing
                Gycrop = Nothing

                '*****************************
                ' affine corner estimate
                Dim vX(0 To winxmax, 0 To winxmax) As Double
                Dim vY(0 To winxmax, 0 To winxmax) As Double

                'These are the micro-shifts of the matrices K1 and K2 but only inside the interest zone
                'and the gradient products weighted by the gaussian mask
                For y As Integer = 0 To winxmax
                    For x As Integer = 0 To winxmax
                        ' Absolute coordinates of each window sample, row direction in vX and
                        ' column direction in vY.
                        vX(x, y) = corner1 + K1(x, y)
                        vY(x, y) = corner2 + K2(x, y)
                        Ax2(x, y) = Gx(x, y) * Gx(x, y) * xc(x, y)
                        Ay2(x, y) = Gy(x, y) * Gy(x, y) * xc(x, y)
                        Axy(x, y) = Gx(x, y) * Gy(x, y) * xc(x, y)
                    Next
                Next

                Dim T1(0 To winxmax, 0 To winxmax) As Double
                Dim T2(0 To winxmax, 0 To winxmax) As Double
                Dim T11(0 To winxmax, 0 To winxmax) As Double
                Dim T21(0 To winxmax, 0 To winxmax) As Double

                Dim V11, V22 As Single
                Dim sumAxx, sumAxy, sumAyy As Single
                ' bsum = G'*G*v
                V11 = 0
                V22 = 0
                sumAxx = 0
                sumAxy = 0
                sumAyy = 0

                For y As Integer = 0 To winxmax
                    For x As Integer = 0 To winxmax
                        T1(x, y) = Ax2(x, y) * vX(x, y)
                        T2(x, y) = Axy(x, y) * vY(x, y)
                        ' V11 and V22 accumulate b in the normal equations M * q = b, whose
                        ' solution is the point q for which q - v is, in weighted least squares,
                        ' orthogonal to the gradient at every sample v.
                        V11 += (T1(x, y) + T2(x, y))
                        T11(x, y) = Axy(x, y) * vX(x, y)
                        T21(x, y) = Ay2(x, y) * vY(x, y)
                        V22 += (T11(x, y) + T21(x, y))
                        sumAxx += Ax2(x, y)
                        sumAxy += Axy(x, y)
                        sumAyy += Ay2(x, y)
                    Next
                Next

                Dim bsum() As Single = {V11, V22}

                ' G_k -1 * bsum
                Dim detM As Single

                ' Determinant of M = [sumAxx sumAxy; sumAxy sumAyy]; a uniform patch makes it
                ' zero, and gk then holds infinities or NaN.
                detM = sumAxx * sumAyy - sumAxy ^ 2

                Dim gk(0 To 1) As Single
                ' Explicit 2x2 inverse times b: M = [2 0; 0 2] and b = (4, 6) give gk = (2, 3).
                gk(0) = (sumAyy * bsum(0) - sumAxy * bsum(1)) / detM
                gk(1) = (sumAxx * bsum(1) - sumAxy * bsum(0)) / detM

                '*****************************
                ' subpixel iteration - saddle point?
                ' https://uk.mathworks.com/help/matlab/ref/svd.html
                ' http://www.cplusplus.com/reference/algorithm/minmax/
                ' http://www.aforgenet.com/framework/docs/html/1fa9be16-6a1d-9869-a6b2-a0a7e8623887.htm (.NET library of the function that can be used)
                ' http://www.aforgenet.com/framework/downloads.html
                Dim matrixA As New AForge.Math.Matrix3x3
                ' M sits in the upper-left of a 3x3 matrix with 1 in the last diagonal slot so the
                ' AForge 3x3 SVD can be applied.
                matrixA.V00 = sumAxx
                matrixA.V10 = sumAxy

                matrixA.V01 = sumAxy
                matrixA.V11 = sumAyy

                matrixA.V22 = 1.0

                Dim matrixU, matrixV As AForge.Math.Matrix3x3, matrixW As AForge.Math.Vector3

                'The ratio of the singular values matrixW.Y / matrixW.X ought to be close to 1
                matrixA.SVD(matrixU, matrixW, matrixV)

                If matrixW.Y / matrixW.X > 50 Then
                    MsgBox("Not done")

                    ' A is singular,
                    ' compute the gx,gy projected onto the row null space,  
                    Dim nullVtrans() As Single = {matrixV.V11, matrixV.V10}

                    ' subtract off the parallel component
                    Dim lilxt1(0 To 1) As Single
                    For i As Integer = 0 To 1
                        lilxt1(i) = xkNEW(i) - gk(i)
                    Next

                    ' take the dot product

                    Dim tempdotproduct, tempdotproduct3 As Single
                    Dim tempdotproduct2(0 To 1) As Single
                    tempdotproduct = 0
                    For i As Integer = 0 To 1
                        tempdotproduct2(i) = lilxt1(i) * nullVtrans(i)
                        tempdotproduct += tempdotproduct2(i)
                    Next
                    tempdotproduct2 = Nothing

                    ' multiply the dot product by the null vector.

                    Dim lilxt3(0 To 1) As Single
                    tempdotproduct3 = 0

                    For i As Integer = 0 To 1
                        lilxt3(i) = tempdotproduct * nullVtrans(i)
                    Next

                    For i As Integer = 0 To 1
                        xkNEW(i) = xkNEW(i) + lilxt3(i)
                    Next
                End If

                ' Change is measured between the previous estimate and gk, then gk becomes the
                ' estimate; the loop ends when both absolute changes are at most eps.
                epsilonvector = New List(Of Single)
                For i As Integer = 0 To 1
                    epsilonvector.Add(Math.Abs(xkNEW(i) - gk(i)))
                    xkNEW(i) = gk(i)
                Next
                LoopCount += 1

            End While

        Next

        ' swap the co-ordinates back
        p2src = xkNEW.ToList
        ' Restores the caller's coordinate order.
        p2src.Reverse()
        xkNEW = p2src.ToArray
        ' Writes elapsed milliseconds to the console on every call.
        Console.WriteLine(sw.ElapsedMilliseconds)
        ' PointF stores Single, so the Double estimate is narrowed here.
        Return New PointF(xkNEW(0), xkNEW(1))

    End Function


    ''' <summary>
    ''' Central differences inside, one-sided differences on the border, taken along the first
    ''' index: 1, 4, 9 give 3, 4, 5. Needs a square array at least 2 wide; a 1x1 array leaves
    ''' derivsituation empty and Average throws.
    ''' </summary>
    Private Shared Function Gradient2Dgy(ByVal a As Double(,)) As Double(,)
        ' forward and backward differences are used along the boundary

        Dim numsize As Integer = UBound(a, 1) + 1 'the size of the image
        Dim numOfElements As Integer = numsize - 1

        'resizing beforehand to avoid multiarray problem
        Dim gy(0 To numOfElements, 0 To numOfElements) As Double

        'j' is the column and 'i' is the row of the image(a)
        For j As Integer = 0 To numOfElements
            For i As Integer = 0 To numOfElements

                Dim Aj2Inside As New List(Of Double)
                'Each point gets the average of the differences to its neighbours along the column

                If i <> 0 Then
                    Aj2Inside.Add(a(i - 1, j))
                End If
                Aj2Inside.Add(a(i, j))

                If i <> numOfElements Then
                    Aj2Inside.Add(a(i + 1, j))
                End If

                Dim derivsituation As New List(Of Double)
                For k As Integer = 0 To Aj2Inside.Count - 2
                    derivsituation.Add(Aj2Inside(k + 1) - Aj2Inside(k))
                Next

                gy(i, j) = derivsituation.Average()

            Next
        Next

        Return gy
    End Function

    ''' <summary>
    ''' Same scheme as Gradient2Dgy, taken along the second index.
    ''' </summary>
    Private Shared Function Gradient2Dgx(ByVal a As Double(,)) As Double(,)
        ' gx is numerically differentiated along the rows
        Dim numsize As Integer = UBound(a, 1) + 1
        Dim numOfElements As Integer = numsize - 1

        'resizing beforehand to avoid multiarray problem
        Dim gx(0 To numOfElements, 0 To numOfElements) As Double

        For i As Integer = 0 To numOfElements
            For j As Integer = 0 To numOfElements

                Dim Aj2Inside As New List(Of Double)

                If j <> 0 Then
                    Aj2Inside.Add(a(i, j - 1))
                End If
                Aj2Inside.Add(a(i, j))

                If j <> numOfElements Then
                    Aj2Inside.Add(a(i, j + 1))
                End If

                Dim derivsituation As New List(Of Double)
                For k As Integer = 0 To Aj2Inside.Count - 2
                    derivsituation.Add(Aj2Inside(k + 1) - Aj2Inside(k))
                Next

                gx(i, j) = derivsituation.Average()

            Next
        Next
        Return gx
    End Function

    ''' <summary>
    ''' Applies a 3-tap kernel to a square array, keeping its size. With bIsRow True, out(i, j) =
    ''' b(0)*a(i+1, j) + b(1)*a(i, j) + b(2)*a(i-1, j); with False the same along the second index.
    ''' Samples outside count as zero: 10, 20, 30 with {0.3, 0.7, 0} gives 23 in the middle.
    ''' </summary>
    Private Shared Function conv2(ByVal a As Double(,), ByVal b As Single(), ByVal bIsRow As Boolean) As Double(,) 'receives image and kernel, outputs convoluted 2D array 

        Dim numsize As Integer = UBound(a, 1) + 1
        Dim widen_add, deepen_add As Integer
        deepen_add = 0
        widen_add = 0
        If bIsRow Then
            widen_add = 2
        Else : deepen_add = 2
        End If


        ' Padded by 2 along the shifted index only, so every shifted copy fits.
        Dim atempConvoluted(0 To numsize + widen_add - 1, 0 To numsize + deepen_add - 1) As Double
        'convolute

        For j As Integer = 0 To deepen_add
            For i As Integer = 0 To widen_add

                'position of the shifted image in the result array
                Dim j1 As Integer = j
                Dim j2 As Integer = j1 + numsize - 1
                Dim i1 As Integer = i
                Dim i2 As Integer = i1 + numsize - 1
                Dim Icrop(0 To numsize - 1, 0 To numsize - 1) As Single
                'kernel element for this shift
                Dim matrixbound As Integer = Math.Max(j, i)

                ' One of i and j is always 0, so matrixbound is both the shift and the kernel
                ' index.
                For y As Integer = 0 To numsize - 1
                    For x As Integer = 0 To numsize - 1
                        ' Icrop is Single, so each weighted sample is rounded to single precision
                        ' before accumulating.
                        Icrop(x, y) = a(x, y) * b(matrixbound)
                    Next
                Next

                For j3 As Integer = j1 To j2
                    For i3 As Integer = i1 To i2
                        'increment the value in the new array pointed at by the corresponding element in the image array
                        atempConvoluted(i3, j3) += Icrop(i3 - i1, j3 - j1)
                    Next
                Next

            Next
        Next

        Dim outatemp(0 To numsize - 1, 0 To numsize - 1) As Double

        For j As Integer = 0 To numsize - 1
            For i As Integer = 0 To numsize - 1

                If bIsRow Then
                    ' Reading at offset 1 centres the kernel so b(1) lands on the sample itself.
                    outatemp(i, j) = atempConvoluted(i + 1, j)
                Else ' this is if the bisrow is false
                    outatemp(i, j) = atempConvoluted(i, j + 1)
                End If
            Next
        Next
        Return outatemp
    End Function
End Class
