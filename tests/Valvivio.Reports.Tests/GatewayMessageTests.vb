Imports System.Reflection
Imports Symelor.Wireless.BLayer.WirelessTools

''' <summary>
''' The router identification request that EPlexIntegration queues for a USB gateway is a
''' wireless protocol message: it must deserialize through the wireless tools with the gateway's
''' address and the requested status.
''' </summary>
Public Class GatewayMessageTests

    Private Shared Function QueuedRequest(isLegacy As Boolean) As Byte()
        Dim usbType = GetType(EPlexIntegration).GetNestedType("CUSBInterface", BindingFlags.NonPublic)
        Dim usb = Activator.CreateInstance(usbType, nonPublic:=True)
        usbType.GetField("sDeviceSN").SetValue(usb, "0011223344AA")
        usbType.GetField("IsLegacy", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(usb, isLegacy)
        Assert.True(CBool(usbType.GetMethod("RequestRouterIdentification").Invoke(usb, Nothing)))
        Dim queue = CType(usbType.GetField("m_USBMessageToGWYQueue").GetValue(usb), KIM.GEN.Tools.CQueueManager)
        Return CType(queue.DequeueMsgSync(), Byte())
    End Function

    <Fact>
    Public Sub RouterIdentificationRequestSerializesThroughTheWirelessTools()
        Dim gatewayAddress As Byte() = {&H0, &H11, &H22, &H33, &H44, &HAA}

        Dim multiSegment As New M_uDHSP()
        Assert.True(multiSegment.DeSerialize(QueuedRequest(False), True))
        Dim control = Assert.IsType(Of uDHSP_GatewayControl)(multiSegment.GetMessage())
        Assert.Equal(uDHSP_GatewayControl.eCommandTypeMasks.GS_COMMAND_MASK_REQ_STS, control.SelectedCommand)
        Assert.Equal(gatewayAddress, control.GatewayUniqueID)

        Dim legacy As New M_XDHSP()
        Assert.True(legacy.DeSerialize(QueuedRequest(True), True))
        Dim request = Assert.IsType(Of XDHSP_StatusRequest)(legacy.GetMessage())
        Assert.True(request.SelectedRequest.HasFlag(XDHSP_StatusRequest.eStatusRequestAttributes.R_PARAM_ZIGBEE_CHANNEL))
        Assert.Equal(gatewayAddress, request.GatewayUniqueID)
    End Sub

End Class
