' Calibrates a camera from a folder of checkerboard images, as frmCalibrateCamera does, prints
' the optimum model and saves it as calib.xml in the folder.
'   Calibrate.exe <folder> <squares per side> <square size> [assumption index 0-7, default 7]
Imports Check3Dcore

Module Calibrate

    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.WriteLine("Usage: Calibrate.exe <folder> <squares per side> <square size> [assumption index 0-7]")
            Return 1
        End If

        Dim files = IO.Directory.GetFiles(args(0)).Where(Function(f) clsImageUtilities.IsValidFileformat(f)).OrderBy(Function(f) f).ToList
        Dim ModelIndex As Integer = If(args.Length > 3, CInt(args(3)), 7)

        Dim cal As New clsCameraCalibrationParameters(CInt(args(2)), CInt(args(1)))
        AddHandler cal._MessageDelegate, Sub(m) Console.WriteLine(m)
        If Not cal.ExtractCorners(files, 0, New List(Of Integer), False, False) Then Return 1

        ' Images without a board are left out, as the image list ticks them.
        Dim data = cal.ImageData
        Dim excluded As New List(Of Integer)
        For i = 0 To data.Count - 1
            If Not data(i).IsCornersFound Then excluded.Add(i)
        Next

        cal.ConfigureCalibration(New List(Of Integer) From {ModelIndex}, excluded, False, 100, False)
        cal.RefineCalibration()
        cal.CalculateProjErrors()
        cal.OptimumModelIndex = ModelIndex

        Dim CM = cal.OptimumModel
        If CM Is Nothing Then
            Console.WriteLine("No solution.")
            Return 1
        End If
        Console.WriteLine("Model " & ModelIndex & " from " & (files.Count - excluded.Count) & " images:")
        Console.WriteLine("fc = " & CM.fc.X.ToString("F2") & ", " & CM.fc.Y.ToString("F2"))
        Console.WriteLine("cc = " & CM.cc.X.ToString("F2") & ", " & CM.cc.Y.ToString("F2"))
        Console.WriteLine("kc = " & String.Join(", ", CM.kc.Select(Function(k) k.ToString("F5"))))
        Console.WriteLine("RMS error = " & CM.projError.ToString("F4") & " px")

        cal.SaveCalibrationImageInXML()
        If Not cal.SaveXML(IO.Path.Combine(args(0), "calib.xml"), False) Then Return 1
        Console.WriteLine("Saved " & cal.Filename)
        Return 0
    End Function

End Module
