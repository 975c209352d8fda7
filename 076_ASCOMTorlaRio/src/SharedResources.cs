/*
 * Keeps every caption as mutable statics, mostly in groups of three: an English value, a Chinese
 * value, and an active field that the windows read. A language switch has to assign the En or Cn
 * field to the active one. Because these are plain statics, only text read after the assignment
 * changes; a label that already copied the old value keeps it.
 */
namespace ASCOM.TorlaRio
{
    /// <summary>
    /// The texts that the server's windows and messages show, in English (En) and Chinese (Cn). The active text of
    /// each (the name without En/Cn, or with Text) starts in English; TelescopeHardware.InitTranslateText sets the
    /// language of the culture. The error texts are those of the mount's goto error codes e1 to e13.
    /// </summary>
    public static class SharedResources
    {
        /// <summary>
        /// Static initializers run in textual order. Each active field is declared after its En
        /// field, so it starts as the English value rather than null.
        /// </summary>
        public static string EquatorialMountEn = "Equatorial", EquatorialMountCn = "赤道仪", EquatorialMount = EquatorialMountEn;
        public static string AltAzimuthMountEn = "Alt-Azimuth", AltAzimuthMountCn = "经纬仪", AltAzimuthMount = AltAzimuthMountEn;
        public static string ConnectStatusEn = "Connected", ConnectStatusCn = "已连接", ConnectStatus = ConnectStatusEn;
        public static string ShowAdvancedEn = "Advanced", ShowAdvancedCn = "高级", ShowAdvanced = ShowAdvancedEn;

        public static string BtnConnectTextEn = "Connect", BtnConnectTextCn = "连接", BtnConnectText = BtnConnectTextEn;
        public static string BtnConnectingTextEn = "Connecting...", BtnConnectingTextCn = "连接中...", BtnConnectingText = BtnConnectingTextEn;
        public static string BtnDisconnectTextEn = "Disconnect", BtnDisconnectTextCn = "断开", BtnDisconnectText = BtnDisconnectTextEn;

        /// <summary>
        /// The long prompts are spread over separate declarations, but the active field is still
        /// declared last and so starts from the En value above it.
        /// </summary>
        public static string FWUpdateDialogTextEn = "Client programs are connected to the mount. Updating the firmware will interrupt them. Continue?";
        public static string FWUpdateDialogTextCn = "有客户端程序正在连接赤道仪，更新固件会中断它们。是否继续？";
        public static string FWUpdateDialogText = FWUpdateDialogTextEn;
        public static string BtnOpenFileEn = "Open File", BtnOpenFileCn = "打开文件", BtnOpenFileText = BtnOpenFileEn;
        /// <summary>
        /// These three groups have no En field. English exists only as the active field's
        /// initializer, so once Chinese is assigned, restoring English needs the literal written
        /// again.
        /// </summary>
        public static string BtnOnlineUpdateCn = "在线更新", BtnOnlineUpdateText = "Online Update";
        public static string lbCurrentFwVerCn = "当前版本:", lbCurrentFwVerText = "Current version:";
        public static string lbLastestFwVerCn = "最新版本:", lbLastestFwVerText = "Latest version:";
        public static string MountFwUpdateEn = "Mount firmware", MountFwUpdateCn = "赤道仪固件", MountFwUpdateText = MountFwUpdateEn;
        public static string HandleFwUpdateEn = "Hand controller firmware", HandleFwUpdateCn = "手柄固件", HandleFwUpdateText = HandleFwUpdateEn;
        public static string HandleWebFwUpdateEn = "Hand controller web firmware", HandleWebFwUpdateCn = "手柄网页固件", HandleWebFwUpdateText = HandleWebFwUpdateEn;
        public static string FirmwareTypeEn = "Firmware type:", FirmwareTypeCn = "固件类型:", FirmwareTypeText = FirmwareTypeEn;
        public static string FirmwareUpdateSuccessEn = "Firmware updated", FirmwareUpdateSuccessCn = "固件更新成功", FirmwareUpdateSuccessText = FirmwareUpdateSuccessEn;
        public static string FirmwareUpdateFailEn = "Firmware update failed", FirmwareUpdateFailCn = "固件更新失败", FirmwareUpdateFailText = FirmwareUpdateFailEn;
        public static string FirmwareUpdateCancelEn = "Firmware update cancelled", FirmwareUpdateCancelCn = "固件更新已取消", FirmwareUpdateCancelText = FirmwareUpdateCancelEn;
        public static string CloseFirmwareUpdateDialogEn = "The firmware is being updated. Close the window when the update has finished.";
        public static string CloseFirmwareUpdateDialogCn = "固件正在更新，请在更新完成后再关闭窗口。";
        public static string CloseFirmwareUpdateDialogText = CloseFirmwareUpdateDialogEn;

        public static string TrackRateEn = "Track rate", TrackRateCn = "跟踪速率", TrackRateText = TrackRateEn;
        public static string SiderealRateEn = "Sidereal", SiderealRateCn = "恒星速", SiderealRateText = SiderealRateEn;
        public static string LunarRateEn = "Lunar", LunarRateCn = "月球速", LunarRateText = LunarRateEn;
        public static string SolarRateEn = "Solar", SolarRateCn = "太阳速", SolarRateText = SolarRateEn;
        /// <summary>
        /// The active field sits on its own line but follows the En field, so it still starts in
        /// English.
        /// </summary>
        public static string AccidentDisconnectDetectedEn = "The connection to the mount was lost", AccidentDisconnectDetectedCn = "与赤道仪的连接意外断开";
        public static string AccidentDisconnectDetectedText = AccidentDisconnectDetectedEn;
        public static string SyncLocalTimeToMountEn = "Sync the PC time to the mount", SyncLocalTimeToMountCn = "同步电脑时间到赤道仪";
        public static string SyncLocalTimeToMountText = SyncLocalTimeToMountEn;
        public static string GetTrackingStatusEn = "Get tracking status", GetTrackingStatusCn = "获取跟踪状态", GetTrackingStatusText = GetTrackingStatusEn;
        public static string PleaseSyncTimeAndLocationFirstEn = "Please sync the time and location first", PleaseSyncTimeAndLocationFirstCn = "请先同步时间和位置";
        public static string PleaseSyncTimeAndLocationFirstText = PleaseSyncTimeAndLocationFirstEn;
        /// <summary>
        /// The En and Cn fields are spelled "Snyc" while the active field is SyncToTargetText. Code
        /// that switches language has to pair these names by hand.
        /// </summary>
        public static string SnycToTargetEn = "Sync to target", SnycToTargetCn = "同步到目标", SyncToTargetText = SnycToTargetEn;
        public static string SlewToCoordinatesEn = "Slew to coordinates", SlewToCoordinatesCn = "转到坐标", SlewToCoordinatesText = SlewToCoordinatesEn;
        public static string ErrorEn = "Error", ErrorCn = "错误", ErrorText = ErrorEn;

        /// <summary>
        /// Success is the no-error text. E1 to E9 follow, each with an English and a Chinese form.
        /// </summary>
        public static string ErrCodeSuccessEn = "Success", ErrCodeSuccessCn = "成功", ErrCodeSuccessText = ErrCodeSuccessEn;
        public static string ErrCodeE1En = "Load data failed.", ErrCodeE1Cn = "加载数据失败。", ErrCodeE1Text = ErrCodeE1En;
        public static string ErrCodeE2En = "Target is beyond HA limit.", ErrCodeE2Cn = "目标超出时角限制。", ErrCodeE2Text = ErrCodeE2En;
        public static string ErrCodeE3En = "Target below horizon.", ErrCodeE3Cn = "目标在地平线以下。", ErrCodeE3Text = ErrCodeE3En;
        public static string ErrCodeE4En = "Object not found.", ErrCodeE4Cn = "未找到目标。", ErrCodeE4Text = ErrCodeE4En;
        public static string ErrCodeE5En = "Goto failed.", ErrCodeE5Cn = "转到失败。", ErrCodeE5Text = ErrCodeE5En;
        public static string ErrCodeE6En = "Not tracking.", ErrCodeE6Cn = "未跟踪。", ErrCodeE6Text = ErrCodeE6En;
        public static string ErrCodeE7En = "Busy.", ErrCodeE7Cn = "忙。", ErrCodeE7Text = ErrCodeE7En;
        public static string ErrCodeE8En = "Sync failed.", ErrCodeE8Cn = "同步失败。", ErrCodeE8Text = ErrCodeE8En;
        public static string ErrCodeE9En = "No target set.", ErrCodeE9Cn = "未设置目标。", ErrCodeE9Text = ErrCodeE9En;
        /// <summary>
        /// E10 to E13 have only an active field with no En or Cn counterpart, so they stay in
        /// English unless assigned directly.
        /// </summary>
        public static string ErrCodeE10Text = "Target not set.";
        public static string ErrCodeE11Text = "Target out of limits.";
        public static string ErrCodeE12Text = "Target azimuth outside limits.";
        public static string ErrCodeE13Text = "Target altitude is outside limits.";
    }
}
