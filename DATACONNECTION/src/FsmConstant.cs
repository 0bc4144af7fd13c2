using System;
using System.Linq;

namespace DATACONNECTION
{
    //----------------------------------------
    // Definition of events , callback functions

    /// <summary>
    /// Program started callback function.
    /// </summary>
    public delegate void DelSetStartup();

    /// <summary>
    /// Cancel login callback function.
    /// </summary>
    public delegate void DelShowSecret();

    /// <summary>
    /// Thread end callback function.
    /// </summary>
    public delegate void DelEndProgress();

	/// <summary>
    /// Status(and color) of fsm.
    /// </summary>
    internal delegate void DelChangeStatus(string status, object color = null);

    /// <summary>
    /// Callback function to get update information from server.
    /// </summary>
    internal delegate void DelGetUpdateInformationFromServer();

    /// <summary>
    /// Callback function to show update information.
    /// </summary>
    /// <param name="version">Version.</param>
    /// <param name="date">Date.</param>
    /// <param name="size">Size.</param>
    internal delegate void DelShowUpdateInformation(string version, string date, string size);

    /// <summary>
    /// Callback function to select tab page.
    /// </summary>
    /// <param name="tabPage">Tab page to select.</param>
    public delegate void DelSelectTab(System.Windows.Forms.TabPage tabPage);

    /// <summary>
    /// Usb device ready callback function.
    /// </summary>
    /// <param name="isReady">
    /// true: Usb device connected, or, false: Usb device disconnected.
    /// </param>
    public delegate void DelUsbReady(bool isReady);

	/// <summary>
    /// Usb attach callback function.
    /// </summary>
    /// <param name="isAttached">
    /// true: Usb device attached, or, false: Not attached.
    /// </param>
    public delegate void DelUsbAttach(bool isAttached);

    /// <summary>
    /// Delegate for touch control.
    /// </summary>
    internal delegate void DelTouchControl();

    /// <summary>
    /// Delegate for touch control return bool value.
    /// </summary>
    internal delegate bool DelTouchControlReturnBool();

    /// <summary>
    /// Callback function to get bulk transfer status.
    /// </summary>
    /// <param name="isTransferring">
    /// true: Transfering, false: Stopping.
    /// </param>
    public delegate void DelUsbTransfer(bool isTransferring);

    /// <summary>
    /// Callback function to get bulk transfer progress.
    /// </summary>
    /// <param name="progress">
    /// Value of progress.
    /// </param>
    public delegate void DelReportProgress(int progress);

    /// <summary>
    /// Callback function to set progress bar range.
    /// </summary>
    /// <param name="start">Min value of progress bar.</param>
    /// <param name="end">Max value of progress bar.</param>
    public delegate void DelSetRange(int start, int end);

    /// <summary>
    /// Callback function to start progress bar.
    /// </summary>
    /// <param name="min">Minimum value of progress bar.</param>
    /// <param name="max">Maximum value of progress bar.</param>
    /// <param name="state">Status string of progress bar.</param>
    public delegate void DelStartProgress(int min, int max, string state);

    /// <summary>
    /// Delegate for closing main form.
    /// </summary>
    public delegate void DelCloseMainForm();

    /// <summary>
    /// Delegate for enable buttons.
    /// </summary>
    /// <param name="enable">
    /// true : Enable, flase : Disable
    /// </param>
    public delegate void DelEnableButtons(bool enable);

    //----------------------------------------

    internal static class FsmUpdateInformation
    {

        /// <summary>
        /// ID for Firmware information file
        /// </summary>
        public const String ID_FIRMWARE = "31SR";

        /// <summary>
        /// ID for PC_Software information file
        /// </summary>
        public const String ID_PC_SOFTWARE = "DC31";
        
        /// <summary>
        /// Elnozo directory default location to have folders and files for program
        /// </summary>
        public const String DIRECTORY_ELNOZO = @"C:\Elnozo\31Series\DataConnection\";

        /// <summary>
        /// Program Name to start by downloader, if you want to move the name, you need to modify FsmUpdateInformation.cs and FsmDownloader.cs of GuiFsmDownloader30 project.
        /// </summary>
        public const String EXECUTABLE_NAME = "DataConnection31.exe";

        /// <summary>
        /// Default Server Path
        /// </summary>
        public const String DEFAULT_SERVER = "http://www.elnozo.example";

        /// <summary>
        /// Default Full Path for XML File Location of Update Information of DataConnection
        /// </summary>
        public const String DEFAULT_LOCATION_UPDATE_INFORMATION = @"/dev/splicers/31Series/Update/UpdateInformation31Series.xml";

        /// <summary>
        /// Default Full Path for Downloader of DataConnection
        /// </summary>
        public const String DEFAULT_LOCATION_DOWNLOADER = @"/dev/splicers/31Series/Update/DataConnection/DC_dlr.selnodor";
    }
    //----------------------------------------
    // Definition of interface

    public interface ITabPanel
    {
        /// <summary>
        /// Implementers expose their content panel, so a host can put it into the tab page that it
        /// assigns through tabPage.
        /// </summary>
        System.Windows.Forms.Panel mainPanel { get; }
        /// <summary>
        /// The tab page can only be set, never read back through this interface.
        /// </summary>
        System.Windows.Forms.TabPage tabPage { set; }
    }
    
    public interface IProgressBar
    {
        /// <summary>
        /// Call this first to set the range; values passed to ProgressBarUpdate should stay within
        /// startValue to endValue.
        /// </summary>
        void ProgressBarStart(int startValue, int endValue, String state);
        void ProgressBarUpdate(int value);
        /// <summary>
        /// Ends the sequence that ProgressBarStart opened.
        /// </summary>
        void ProgressBarEnd();
    }
}
