' Stands in for CalibSolver.exe, the solver program that frmCalibrateCamera's console mode starts
' through runsolver.bat: loads the calibration file named on the command line (saved after
' ConfigureCalibration), calibrates it through clsCameraCalibrationParameters and saves it back.
Imports Check3Dcore

Module CalibSolver

    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("Usage: CalibSolver.exe calibrate.xml")
            Return 1
        End If

        Dim cal As clsCameraCalibrationParameters = clsCameraCalibrationParameters.LoadXML(args(0))
        If cal Is Nothing Then
            Console.WriteLine("Cannot load " & args(0))
            Return 1
        End If

        Console.WriteLine("Solving " & args(0) & " ...")
        cal.RefineCalibration()

        If Not cal.SaveXML(args(0), True) Then Return 1
        Console.WriteLine("Solved and saved.")
        Return 0
    End Function

End Module
