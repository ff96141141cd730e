' Declares enums for image file extensions, image kinds and identity kinds, numbered from 0 by
' position unless a value is given. ImageType and IdentityType give each member a resource key in
' EnumResource. ImageExtension carries no keys, so its members can only be shown by their names.
Imports Valvivio.Enums.EnumExtensions

Namespace Enums
    ''' <summary>
    ''' Members take 0 through 12 by position and, except MultiPageTiff, are spelled in lowercase.
    ''' Adding one in the middle renumbers every member after it.
    ''' </summary>
    Public Enum ImageExtension
        jpg
        jpeg
        jpe
        bmp
        gif
        ico
        png
        tif
        tiff
        hdp
        jxr
        wdp
        MultiPageTiff
    End Enum

    ''' <summary>
    ''' Photo is 0, so an unassigned ImageType reads as Photo.
    ''' </summary>
    Public Enum ImageType
        <LocalizedDescription("Photo", GetType(My.Resources.EnumResource))>
        Photo
        <LocalizedDescription("ID", GetType(My.Resources.EnumResource))>
        ID
        <LocalizedDescription("BusinessCard", GetType(My.Resources.EnumResource))>
        BusinessCard
        <LocalizedDescription("Template", GetType(My.Resources.EnumResource))>
        Template
        <LocalizedDescription("Device", GetType(My.Resources.EnumResource))>
        Device
        <LocalizedDescription("Normal", GetType(My.Resources.EnumResource))>
        Normal
        <LocalizedDescription("Graphic", GetType(My.Resources.EnumResource))>
        Graphic
        <LocalizedDescription("Signature", GetType(My.Resources.EnumResource))>
        Signature
    End Enum

    ''' <summary>
    ''' Valvivio is 0, so an unassigned field reads as Valvivio.
    ''' </summary>
    Public Enum IdentityType
        <LocalizedDescription("Valvivio", GetType(My.Resources.EnumResource))>
        Valvivio
        <LocalizedDescription("MSAM", GetType(My.Resources.EnumResource))>
        MSAM
        <LocalizedDescription("ADDS", GetType(My.Resources.EnumResource))>
        ADDS
        ''' <summary>
        ''' ValvivioIdentity is the client's name of Valvivio. The client's other identities follow
        ''' from 3; like MSAM and ADDS, each logs on by its SID.
        ''' </summary>
        <LocalizedDescription("Valvivio", GetType(My.Resources.EnumResource))>
        ValvivioIdentity = Valvivio
        ''' <summary>
        ''' User needs its explicit 3 because a member after the ValvivioIdentity alias would
        ''' otherwise take 0 + 1 = 1 and collide with MSAM. Since Valvivio and ValvivioIdentity
        ''' share 0, turning 0 into a name may give either one.
        ''' </summary>
        <LocalizedDescription("User", GetType(My.Resources.EnumResource))>
        User = 3
        <LocalizedDescription("SmartcardIdentity", GetType(My.Resources.EnumResource))>
        SmartcardIdentity = 4
        <LocalizedDescription("GoogleIdentity", GetType(My.Resources.EnumResource))>
        GoogleIdentity = 5
        <LocalizedDescription("YahooIdentity", GetType(My.Resources.EnumResource))>
        YahooIdentity = 6
    End Enum
End Namespace
