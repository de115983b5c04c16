Imports System.Security.Cryptography
Imports System.Text
Imports SolidWorks.Interop.sldworks

Namespace Global.SOLROTIA.FrameWork.SolidWorks
''' <summary>
''' The maker's fingerprint of a part: a hash of its feature tree (feature types and names) and the
''' values of its dimensions, so equal geometry gives an equal id whatever the file is called.
''' </summary>
Public Class FingerprintCalculator
    Private ReadOnly _model As ModelDoc2

    Public Sub New(swApp As SldWorks, swModel As ModelDoc2)
        _model = swModel
    End Sub

    Public ReadOnly Property Fingerprint As String
        Get
            Dim text As New StringBuilder()
            Dim feature = TryCast(_model.FirstFeature(), Feature)
            While feature IsNot Nothing
                text.Append(feature.GetTypeName2()).Append(":"c).Append(feature.Name).Append(";"c)
                Dim displayDimension = TryCast(feature.GetFirstDisplayDimension(), DisplayDimension)
                While displayDimension IsNot Nothing
                    Dim value As Double = displayDimension.GetDimension2(0).GetSystemValue3(1, Nothing)(0)
                    text.Append(Math.Round(value, 8).ToString(Globalization.CultureInfo.InvariantCulture)).Append(";"c)
                    displayDimension = TryCast(feature.GetNextDisplayDimension(displayDimension), DisplayDimension)
                End While
                feature = TryCast(feature.GetNextFeature(), Feature)
            End While
            Using sha As SHA1 = SHA1.Create()
                Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(text.ToString()))).Replace("-", "")
            End Using
        End Get
    End Property
End Class
End Namespace
