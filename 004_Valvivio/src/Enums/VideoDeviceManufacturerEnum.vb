Namespace Enums

    ''' <summary>
    ''' Values run 102 to 113 without gaps; none is 0, so an unassigned field of this type matches
    ''' no member.
    ''' </summary>
    Public Enum VideoDeviceManufacturerEnum

        ''' <summary>
        ''' Exacq holds 102, the lowest value, and its alias eXacqVision shares it, so a stored 102
        ''' compares equal to both names.
        ''' </summary>
        <LocalizedDescription("Exacq", GetType(My.Resources.EnumResource))>
        Exacq = 102

        <LocalizedDescription("Milestone", GetType(My.Resources.EnumResource))>
        Milestone = 103

        <LocalizedDescription("OpenEye", GetType(My.Resources.EnumResource))>
        OpenEye = 104


        ''' <summary>
        ''' OpenEyeESeries has its own value, 105, so a check for OpenEye (104) does not match it.
        ''' </summary>
        <LocalizedDescription("OpenEyeESeries", GetType(My.Resources.EnumResource))>
        OpenEyeESeries = 105

        <LocalizedDescription("Avigilon", GetType(My.Resources.EnumResource))>
        Avigilon = 106

        <LocalizedDescription("i3International", GetType(My.Resources.EnumResource))>
        i3International = 107

        <LocalizedDescription("ONSSI", GetType(My.Resources.EnumResource))>
        ONSSI = 108

        ''' <summary>
        ''' Two aliases below point at ValvivioSpec (109), so parsing "Valvivio_Spec" or
        ''' "Valvivio_DVR" yields 109, and the three names cannot be told apart after that.
        ''' </summary>
        <LocalizedDescription("ValvivioSpec", GetType(My.Resources.EnumResource))>
        ValvivioSpec = 109

        <LocalizedDescription("Salient", GetType(My.Resources.EnumResource))>
        Salient = 110

        <LocalizedDescription("Toshiba", GetType(My.Resources.EnumResource))>
        Toshiba = 111

        ''' <summary>
        ''' ToshibaESeries (112) is separate from Toshiba (111), just as the OpenEye pair is.
        ''' </summary>
        <LocalizedDescription("ToshibaESeries", GetType(My.Resources.EnumResource))>
        ToshibaESeries = 112

        ''' <summary>
        ''' A new maker would take 114; each description key equals its member name.
        ''' </summary>
        <LocalizedDescription("Hikvision", GetType(My.Resources.EnumResource))>
        Hikvision = 113

        ''' <summary>
        ''' The client's names of makers above (Valvivio_DVR opens the ValvivioSpec viewer), then
        ''' from 114 the recorders it opens in the OpenEye viewer.
        ''' </summary>
        <LocalizedDescription("Exacq", GetType(My.Resources.EnumResource))>
        eXacqVision = Exacq

        ''' <summary>
        ''' Each alias reuses its target's description key, so both names show the same resource
        ''' text.
        ''' </summary>
        <LocalizedDescription("i3International", GetType(My.Resources.EnumResource))>
        i3_International = i3International

        <LocalizedDescription("ValvivioSpec", GetType(My.Resources.EnumResource))>
        Valvivio_Spec = ValvivioSpec

        ''' <summary>
        ''' Several names share 109, so Enum.ToString or GetName may return any of them; compare
        ''' values rather than names.
        ''' </summary>
        <LocalizedDescription("ValvivioSpec", GetType(My.Resources.EnumResource))>
        Valvivio_DVR = ValvivioSpec

        <LocalizedDescription("Salient", GetType(My.Resources.EnumResource))>
        Salient_SalientSys = Salient

        ''' <summary>
        ''' OpenEyeRecorder continues the numbering at 114 and has its own key, separate from
        ''' OpenEye's entry.
        ''' </summary>
        <LocalizedDescription("OpenEyeRecorder", GetType(My.Resources.EnumResource))>
        OpenEyeRecorder = 114

        <LocalizedDescription("OpenEyeCloud", GetType(My.Resources.EnumResource))>
        OpenEyeCloud = 115

        <LocalizedDescription("OpenEyeNVR", GetType(My.Resources.EnumResource))>
        OpenEyeNVR = 116

        ''' <summary>
        ''' The four American Dynamics members take 117 to 120, and their keys are spelled exactly
        ''' as their names, underscores included.
        ''' </summary>
        <LocalizedDescription("American_Dynamics_Victor_CC5000", GetType(My.Resources.EnumResource))>
        American_Dynamics_Victor_CC5000 = 117

        <LocalizedDescription("American_Dynamics_VideoEdge_Network_Recorder", GetType(My.Resources.EnumResource))>
        American_Dynamics_VideoEdge_Network_Recorder = 118

        <LocalizedDescription("American_Dynamics_VideoEdge_NVR_6_x", GetType(My.Resources.EnumResource))>
        American_Dynamics_VideoEdge_NVR_6_x = 119

        ''' <summary>
        ''' 120 is the highest value; converting an integer outside 102 to 120 raises no error but
        ''' matches no member, and Enum.IsDefined returns False for it.
        ''' </summary>
        <LocalizedDescription("American_Dynamics_VideoEdge_VE6000Client", GetType(My.Resources.EnumResource))>
        American_Dynamics_VideoEdge_VE6000Client = 120

    End Enum

End Namespace
