/*
 * Drives an IO-Link USB interface through the IOLUSBIF20 library. Initialize opens the first
 * master found, and SetTransparentMode then configures and activates its transparent mode.
 * Initialize must have succeeded first, because SetTransparentMode uses the master without
 * checking for null. Terminate destroys the master when one is held.
 */
using SensorMonitorTool.Models;
using System.IO.Ports;
using IOLUSBIF20_DOTNET;

namespace SensorMonitorTool.Modules
{
	class IOLinkUSBIF
	{
		private const int MasterIndex = 0;

		private clsIOLUSBIF20 if20;
		private clsIOLUSBIF20.clsUSBIOLMaster iolm;

		public bool Initialize()
		{
			// A second call reuses the master that an earlier call opened; after a failed call it
			// looks for the master again.
			if (iolm != null)
			{
				return true;
			}

			// clsIOLUSBIF20クラスのインスタンスを作成する。
			if20 = new clsIOLUSBIF20();

			// DLLよりIOLink-USB IF.の情報を取得する。
			clsIOLUSBIF20.clsDllInfo dll_inf = new clsIOLUSBIF20.clsDllInfo();
			clsIOLUSBIF20.clsUSBIOLMaster[] masters = if20.GetUSBMaster();
			// No master is attached, so nothing is opened and the call fails.
			if (masters.Length == 0)
			{
				return false;
			}

			// IOLink-USB IF.の情報を取得しているので、使用したいIOLink-USB
			// IF.の情報をMasterに設定している。
			// 環境によって設定は異なるため注意してください。
			this.iolm = masters[MasterIndex];

			if (iolm.IOL_Create() != clsIOLUSBIF20.eError.IOL_SUCCESS)
			{
				this.iolm = null;
				return false;
			}
			return true;
		}
		public void Terminate()
		{
			if (this.iolm != null)
			{
				this.iolm.IOL_Destroy();
			}
		}
		public bool SetTransparentMode()
		{
			// The start pattern STX, four 70s, ETX matches the frame of CommEnableCommand, and the
			// return pattern uses 71s instead; the baud rate equals the default in
			// ApplicationSetting.
			iolm.Transparent.TPowerDown1 = 0;
			iolm.Transparent.TRecover1 = 0;
			iolm.Transparent.InitiateWakeup = 1;
			iolm.Transparent.TWakeup = 1000;
			iolm.Transparent.StartPatternLength = 6;
			iolm.Transparent.StartPattern[0] = 0x02;
			iolm.Transparent.StartPattern[1] = 70;
			iolm.Transparent.StartPattern[2] = 70;
			iolm.Transparent.StartPattern[3] = 70;
			iolm.Transparent.StartPattern[4] = 70;
			iolm.Transparent.StartPattern[5] = 0x03;
			iolm.Transparent.Baudrate = 38400;
			iolm.Transparent.TransmissionFlags = 0x1F;
			iolm.Transparent.TMinWait = 1000;
			iolm.Transparent.TWaitReturn = 100;
			iolm.Transparent.ReturnPatternLength = 6;
			iolm.Transparent.ReturnPattern[0] = 0x02;
			iolm.Transparent.ReturnPattern[1] = 71;
			iolm.Transparent.ReturnPattern[2] = 71;
			iolm.Transparent.ReturnPattern[3] = 71;
			iolm.Transparent.ReturnPattern[4] = 71;
			iolm.Transparent.ReturnPattern[5] = 0x03;
			iolm.Transparent.TPowerDown2 = 0;

			// Only IOL_SUCCESS counts as success; any other error code gives false.
			var ret = iolm.Transparent.Activate();
			if (ret == clsIOLUSBIF20.eError.IOL_SUCCESS)
			{
				return true;
			}
			return false;
		}
	}
}
