Partial Public Class DeviceEnumerator
    ''' <summary>
    ''' Adds the attached devices found now to attachedProducts, keyed by serial: the printers and other devices the
    ''' detection server (HPDeviceDetection3) reports, then the eligible monitors from WMI. Devices already listed stay.
    ''' </summary>
    Public Shared Sub GetAttachedProductsListFromDeviceScan(ByVal appPath As String, ByRef attachedProducts As Microsoft.VisualBasic.Collection)
        If debugLog.isDebug Then debugLog.debugMessage("Entered GetAttachedProductsListFromDeviceScan", debugLog.IndentType.Indent)
        If attachedProducts Is Nothing Then attachedProducts = New Microsoft.VisualBasic.Collection
        Dim devd As Object = InstantiateBasicDetection(appPath)
        If devd IsNot Nothing Then
            Try
                For Each dev As Object In devd.DetectSync()
                    Dim serial As String = CStr(dev.SerialNumber)
                    If serial <> String.Empty AndAlso Not attachedProducts.Contains(serial) Then
                        Dim att As New AttachedDevice(CStr(dev.ProductLineGroup), CStr(dev.ProductNumber), serial, CStr(dev.ProductName), False, False)
                        If debugLog.isDebug Then debugLog.debugMessage("Device detected: " & att.ToString)
                        attachedProducts.Add(att, serial)
                    End If
                Next
            Catch ex As Exception
                OnDevDetectError(Runtime.InteropServices.Marshal.GetHRForException(ex))
            End Try
        End If
        For Each mon As AttachedDevice In GetHPMonitorsList()
            If Not attachedProducts.Contains(mon.SerialNumber) Then attachedProducts.Add(mon, mon.SerialNumber)
        Next
        If debugLog.isDebug Then debugLog.debugMessage("Exiting GetAttachedProductsListFromDeviceScan", debugLog.IndentType.Outdent)
    End Sub
End Class
