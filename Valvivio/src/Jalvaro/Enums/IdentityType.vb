Imports System.Runtime.Serialization

Namespace Jalvaro.Enums
    ''' <summary>
    ''' Serialization writes and reads the string in each EnumMember Value, not the member name, so
    ''' changing one stops existing data from matching.
    ''' </summary>
    Public Enum IdentityType
        ''' <summary>
        ''' Email is 0, so an unset IdentityType reads as Email.
        ''' </summary>
        <EnumMember(Value:="email")> Email
        <EnumMember(Value:="id")> ID 'for backwards compatible only, ENS doesn't use this type
        <EnumMember(Value:="anonymous")> Anonymous 'for backwards compatible only, ENS doesn't use this type
        <EnumMember(Value:="phone")> Phone
        <EnumMember(Value:="guid")> Guid
        <EnumMember(Value:="mifare")> MIFARE 'not in use
        <EnumMember(Value:="tag-id")> TagID 'for backwards compatible only, ENS doesn't use this type
        <EnumMember(Value:="i-code")> ICode 'not in use
        <EnumMember(Value:="legic")> Legic 'not in use
        <EnumMember(Value:="4002")> Type4002 'not in use
        <EnumMember(Value:="hitag-1")> Hitag1 'not in use
        <EnumMember(Value:="hitag-2")> Hitag2 'not in use
        <EnumMember(Value:="v4050")> v4050 'not in use
        <EnumMember(Value:="hid")> HID 'not in use
        <EnumMember(Value:="bsm-2-legic")> BSM2Legic 'not in use
        <EnumMember(Value:="felicia")> Felicia 'not in use
        <EnumMember(Value:="hid-c1000")> HIDC1000 'not in use
        <EnumMember(Value:="nexkey")> NexKey 'not in use
        <EnumMember(Value:="samsung-nfc")> SamsungNFC 'not in use
        <EnumMember(Value:="nokia-nfc")> NokiaNFC 'not in use
        <EnumMember(Value:="mifare-4k")> MIFARE4K 'not in use
        ''' <summary>
        ''' Keep each Value exactly as written, even where it is spelled differently from the member
        ''' name, because the strings are matched literally.
        ''' </summary>
        <EnumMember(Value:="unknown-iso14443a")> UnknownUSO14443a 'not in use
        <EnumMember(Value:="inter-iso1443a")> InterISO1443a 'not in use
        <EnumMember(Value:="mifare-ultralight")> MIFAREUltralight 'not in use
        <EnumMember(Value:="mifare-desfire")> MIFAREDesfire 'not in use
        <EnumMember(Value:="infineon-sle55")> InfineonSLE55 'not in use
        <EnumMember(Value:="iso15693")> ISO15693 'not in use
        <EnumMember(Value:="infineon-myd")> InfineonMYD 'not in use
        <EnumMember(Value:="unknown-iso14443b")> UnknownISO14443b 'not in use
        <EnumMember(Value:="inter-iso14443b")> InterISO14443b 'not in use
        <EnumMember(Value:="pico14443-3b")> Pico144433b 'not in use
        <EnumMember(Value:="pico14443-2b")> Pico144432b 'not in use
        <EnumMember(Value:="pico15693")> pico15693 'not in use
        <EnumMember(Value:="tag-master")> TagMaster 'not in use
        ''' <summary>
        ''' Only the Wiegand kinds and Custom carry display text.
        ''' </summary>
        <EnumMember(Value:="pure-wiegand"), LocalizedDescription("PureWiegand", GetType(My.Resources.EnumResource))> PureWiegand 'not in use
        <EnumMember(Value:="generic-wiegand"), LocalizedDescription("GenericWiegand", GetType(My.Resources.EnumResource))> GenericWiegand 'not in use
        <EnumMember(Value:="unknown-wiegand"), LocalizedDescription("UnknownWiegand", GetType(My.Resources.EnumResource))> UnknownWiegand 'not in use
        <EnumMember(Value:="number")> Number
        <EnumMember(Value:="number-plate")> NumberPlate 'not in use
        <EnumMember(Value:="octopus")> Octopus
        <EnumMember(Value:="hid-omnike")> HIDOmnike 'not in use 
        <EnumMember(Value:="face")> Face
        <EnumMember(Value:="qr-barcode")> QRBarcode 'Added for barcode app
        <EnumMember(Value:="number-plate-utf")> NumberPlateUTF 'Enum Identifier for Supporting Email address with utf-8 format
        <EnumMember(Value:="long-qr")> LongQR
        ''' <summary>
        ''' Numbers follow declaration order, so add new kinds after Custom to keep the existing
        ''' integer values.
        ''' </summary>
        <EnumMember(Value:="custom"), LocalizedDescription("Custom", GetType(My.Resources.EnumResource))> Custom
        <EnumMember(Value:="pin")> Pin
        <EnumMember(Value:="fingerprint")> Fingerprint
        <EnumMember(Value:="card")> Card
        <EnumMember(Value:="mog")> MOG
    End Enum
End Namespace
