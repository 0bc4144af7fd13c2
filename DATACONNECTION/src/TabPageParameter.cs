/*
 * Shows one parameter tab (MEM, SPL, HEAT or UTY) as a DataGridView that is read from and written
 * to a unit over FsmUSBComm, saved to and loaded from gzip files, and exported to Excel. Each
 * button handler gathers its input, calls FsmUSBComm.StartTransfer, disables inputs and starts one
 * of five BackgroundWorkers, whose completion handler ends the transfer and enables inputs again.
 * Records are held as "KEY=value|..." strings in tmpDataStrings_, one slot per index number. The
 * grid builders lay them out as columns on settings tabs or rows on MEM, using the parameter table
 * picked by model name and identifier. Choosing a new fiber or sleeve type in the mode row resets
 * that column.
 */
using System;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Collections;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Runtime.InteropServices;
using System.ComponentModel;
using System.IO;
using C1.Win.C1FlexGrid;

namespace DATACONNECTION
{
    /// <summary>
    /// The DoWork methods run on worker threads yet read DGridViewSettings and pnlIndex directly.
    /// ConvertValuesToStringStd, which the save worker calls, changes the index panel only through
    /// Invoke, and the grid builders report progress through Invoke as well.
    /// </summary>
    public class TabPageParameter : TabPage, ITabPanel
    {
        // Windows Message
		public const int WM_SETREDRAW = 0x000B;

        // WM_SETREDRAWのwparamの値 
		public const int Win32False = 0;

        // WM_SETREDRAWのwparamの値 
		public const int Win32True = 1;

        // Excel/Open ファイルダイアログ設定ファイル
		private const string EXTENTION_FOR_ALL = "*.f18";

        // Excel 行頭文字
		private const string NUMBERING = "No.";

        // ID Name
		private const string ID_FIBERTYPE = "FIBERTYPE";
		private const string ID_SLEEVETYPE = "SLEEVETYPE";
		/// <summary>
		/// Value columns per exported Excel file. A wider grid is split over several files: 300
		/// columns give 255 in the first file and 45 in a second one named with "_2".
		/// </summary>
		private const int EXCEL_MAX = 255;

        // Backgoundworker
		private BackgroundWorker BackgroundWorkerDownload;
		private BackgroundWorker BackgroundWorkerUpload;
		private BackgroundWorker BackgroundWorkerSave;
		private BackgroundWorker BackgroundWorkerLoad;
		private BackgroundWorker BackgroundWorkerExcel;

        // from TabFormParameter
		public string OPmodel;
		public string OPSerial;

        // Memory
		private string[] MemoryBuffer;

        // UI
		private System.Windows.Forms.Panel pnlMain;
		/// <summary>
		/// Holds five buttons, wired by position in the constructor to btnUpload_Click,
		/// btnDownload_Click, btnLoad_Click, btnSave_Click and btnExcel_Click. The flags passed
		/// there differ for MEM.
		/// </summary>
		private ButtonPanel pnlButtons;
		/// <summary>
		/// Start and end record numbers. StartNumber, EndNumber and Count decide which records are
		/// requested, sent or saved, and how many grid columns (settings tabs) or record rows (MEM)
		/// are built.
		/// </summary>
		private IndexPanel pnlIndex;
		private TabPage tabPage_;
		/// <summary>
		/// On settings tabs, column c holds record StartNumber + c and row r holds
		/// parameterCollection[r], so row and parameter indexes are the same. On MEM tabs each row
		/// is a record (or one fiber of a record for 41R) and each column is a parameter.
		/// </summary>
		private DataGridView DGridViewSettings;

        // Flags
		private bool isParent_;

        // Identifier
		public string identifier_;

        // ModelName
		private string modelName_;

        //  From FsmParam.serialNum
		public string Serial;

        // Row of Mode Select
		private int rowOfModeSelect_;

        // Selected Mode
		private string selectedMode;

        // Data
		private string[] tmpDataStrings_;

        // Backgroundworker CompletedFlag
		private bool completed;

        // Grid Cell Position
		private CellPosition DownCell;

        // Grid Cell Information
		private string preValue_;

        // Set while CellValidating ends the edit, which validates the cell again
		private bool isValidating_;

        // Data Index
		private int startOfData;
		/// <summary>
		/// startOfData and endOfData hold the record range in the grid after a download or load.
		/// btnUpload_Click refuses a panel range that reaches outside them.
		/// </summary>
		private int endOfData;

        // Progress Call back
		public DelStartProgress progressStart;
		/// <summary>
		/// Bound to the parent's IProgressBar methods in the constructor. progressUpdate runs from
		/// BackgroundWorker_ProgressChanged and, through Invoke, from the grid builders.
		/// </summary>
		public DelReportProgress progressUpdate;
		public DelEndProgress progressEnd;
		/// <summary>
		/// OnDownloadCompleated and OnUploadCompleated raise these only while isParent_ is set.
		/// They pass true when the transfer failed or was refused and false when it succeeded.
		/// </summary>
		public CompleatedThread DownloadCompleated;
		public CompleatedThread UploadCompleated;

        // Call back for parent
		public DelEnableButtons enableParentButtons;

        // Parent
		private object parent_;

        // SaveLoad
		private string saveloadFileName;

        // Sleevetype Candidate
		private string[] sleevetypes = new string[30];

        #region Win32 API import
        [DllImport("user32.dll", CharSet = CharSet.Auto, EntryPoint = "SendMessage")]
        public static extern IntPtr SendMessage(IntPtr hWnd, int msg, int wParam, int lParam);
        #endregion
        /// <summary>
        /// Creates the five workers, each with its own DoWork and RunWorkerCompleted handler and
        /// all sharing BackgroundWorker_ProgressChanged. The constructor calls this once, and each
        /// DoWork switches WorkerReportsProgress on itself before its first ReportProgress.
        /// </summary>
        private void SetBackgroundWorker()
        {
            // Download
            BackgroundWorkerDownload = new BackgroundWorker();
            BackgroundWorkerDownload.DoWork += new DoWorkEventHandler(BackgroundWorkerDownload_DoWork);
            BackgroundWorkerDownload.ProgressChanged += new ProgressChangedEventHandler(BackgroundWorker_ProgressChanged);
            BackgroundWorkerDownload.RunWorkerCompleted += new RunWorkerCompletedEventHandler(BackgroundWorkerDownload_RunWorkerCompleted);

            // Upload
            BackgroundWorkerUpload = new BackgroundWorker();
            BackgroundWorkerUpload.DoWork += new DoWorkEventHandler(BackgroundWorkerUpload_DoWork);
            BackgroundWorkerUpload.ProgressChanged += new ProgressChangedEventHandler(BackgroundWorker_ProgressChanged);
            BackgroundWorkerUpload.RunWorkerCompleted += new RunWorkerCompletedEventHandler(BackgroundWorkerUpload_RunWorkerCompleted);

            // Save
            BackgroundWorkerSave = new BackgroundWorker();
            BackgroundWorkerSave.DoWork += new DoWorkEventHandler(BackgroundWorkerSave_DoWork);
            BackgroundWorkerSave.ProgressChanged += new ProgressChangedEventHandler(BackgroundWorker_ProgressChanged);
            BackgroundWorkerSave.RunWorkerCompleted += new RunWorkerCompletedEventHandler(BackgroundWorkerSave_RunWorkerCompleted);

            // Load
            BackgroundWorkerLoad = new BackgroundWorker();
            BackgroundWorkerLoad.DoWork += new DoWorkEventHandler(BackgroundWorkerLoad_DoWork);
            BackgroundWorkerLoad.ProgressChanged += new ProgressChangedEventHandler(BackgroundWorker_ProgressChanged);
            BackgroundWorkerLoad.RunWorkerCompleted += new RunWorkerCompletedEventHandler(BackgroundWorkerLoad_RunWorkerCompleted);

            // Excel
            BackgroundWorkerExcel = new BackgroundWorker();
            BackgroundWorkerExcel.DoWork += new DoWorkEventHandler(BackgroundWorkerExcel_DoWork);
            BackgroundWorkerExcel.ProgressChanged += new ProgressChangedEventHandler(BackgroundWorker_ProgressChanged);
            BackgroundWorkerExcel.RunWorkerCompleted += new RunWorkerCompletedEventHandler(BackgroundWorkerExcel_RunWorkerCompleted);
        }


        #region Background worker
        /// <summary>
        /// バックグラウンドワーカープログレスバー更新処理
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void BackgroundWorker_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            // BackgroundWorker raises ProgressChanged through the synchronization context captured
            // by RunWorkerAsync. For these button-started workers that is the UI thread, so the
            // parent's progress bar can be touched here.
            progressUpdate(e.ProgressPercentage);
        }

        /// <summary>
        /// スプライサーデータ読み取りスレッド
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void BackgroundWorkerDownload_DoWork(object sender, DoWorkEventArgs e)
        {
            // Set Progress
            BackgroundWorkerDownload.WorkerReportsProgress = true;
            BackgroundWorkerDownload.ReportProgress(0);

            // Get Serial
            this.Serial = FsmParam.serialNum;

            // One slot per record in the selected range, indexed by record number minus
            // StartNumber. For example, range 5..8 gives four slots and record 7's reply lands in
            // slot 2.
            tmpDataStrings_ = new string[pnlIndex.Count];

            for (int i = pnlIndex.StartNumber; i <= pnlIndex.EndNumber; i++)
            {
                // Each record gets its own request: the get command of the parameter table,
                // followed by "-n" on every tab but UTY, which has only one record.
                string command = parameterCollection.getCommand;
                if (identifier != "UTY")
                {
                    command += "-" + i.ToString();
                }

                // Attach parameter from Parameter Item
                if (!IsMemoryData && identifier != "UTY")
                {
                    // Settings tabs name every non-caption parameter after the command as "|ID",
                    // asking for those fields. MEM sends only the numbered command, and UTY builds
                    // its list in pieces below.
                    foreach (ParameterItem item in parameterCollection.parameters)
                    {

                        if (item.definition.type != ParameterDefinition.EnParamType.TYPE_CAPTION)
                        {
                            command += "|" + item.definition.identifier;
                        }
                    }

                    // Fix firmware bug
                    if (command.Length % 64 == 62)
                    {
                        // When the length leaves remainder 62 after division by 64, a "0" is
                        // inserted right after a leading %SPL, %HEAT or %UTY. A 126-character
                        // command thus becomes 127 characters; a command starting any other way is
                        // left as it is by the regex.
                        command = Regex.Replace(command, @"^(?<header>%(SPL|HEAT|UTY))", "${header}0");
                    }
                }

                // Transfer
                string ret = "";
                string reply = "";
                if (identifier == "UTY")
                {
                    // UTY appends the identifiers in pieces: once a command passes 480 characters
                    // it is queued and a new one starts from the bare get command. The queued
                    // pieces are sent here, and whatever is left in command is sent after this
                    // block as the last piece.
                    ArrayList pieces = new ArrayList();
                    foreach (ParameterItem item in parameterCollection.parameters)
                    {
                        if (item.definition.type != ParameterDefinition.EnParamType.TYPE_CAPTION)
                        {
                            command += "|" + item.definition.identifier;
                            if (command.Length > 480)
                            {
                                pieces.Add(command);
                                command = parameterCollection.getCommand;
                            }
                        }
                    }
                    foreach (string s in pieces)
                    {
                        reply = "";
                        reply = FsmUSBComm.SendTextAndReceiveText(s);
                        ret += reply;
                        // An empty or missing reply to any queued piece stops the whole download
                        // with Result true, which the completion handler reports as not ready.
                        if (reply == null || reply == "") { e.Result = true; return; }
                        // The separator keeps the last field of one piece's reply apart from the
                        // first field of the next once all replies are joined into one record
                        // string.
                        ret += "|";
                    }
                }
                if (command != "")
                {
                    // Every command still pending, including the last UTY piece, is sent with 5000
                    // as the second argument; MEM requests pass 10 instead of 0 as the third. The
                    // reply is added after any earlier piece replies.
                    reply = FsmUSBComm.SendTextAndReceiveText(command, 5000, IsMemoryData ? 10 : 0);
                    ret += reply;
                }

                // Error (the last piece's reply; the earlier pieces are checked above)
                if (reply == null || reply == "")
                {
                    e.Result = true; return;
                }

                // Fiber Count to tmp buffer
                if (identifier == "SPL" && modelName_ == "41R")
                {
                    // Only 41R splice records that are not BLANK and carry a one- or two-digit
                    // FIBERCOUNT field get the count folded into FIBERTYPE. A failed Regex.Match
                    // has Index 0, so only a match found after the first character counts as
                    // present.
                    if (ret.IndexOf("FIBERTYPE=BLANK") < 0)
                    {
                        if (Regex.Match(ret, @"\|FIBERCOUNT=[\d]{1,2}\|").Index > 0)
                        {
                            ret = AddFiberCount(ret);
                        }
                    }
                }
                // The joined reply is stored for SetDateGrid. Progress then moves by one record's
                // share: range 1..4 reports 25, 50, 75 and 100.
                tmpDataStrings_[i - pnlIndex.StartNumber] = ret;
                BackgroundWorkerDownload.ReportProgress(100 * (i - pnlIndex.StartNumber + 1) / pnlIndex.Count);
            }

            // Update grid
            BackgroundWorkerDownload.ReportProgress(100);
            completed = true;
            // Result false with completed true is the only combination that lets the completion
            // handler build the grid.
            e.Result = false;
        }

        /// <summary>
        /// Fiber Count対応
        /// </summary>
        /// <param name="parameterString"></param>
        /// <returns></returns>
        private string AddFiberCount(string parameterString)
        {
            // Takes the value of the first "|" field that contains "FIBERCOUNT=". If none does,
            // fiberCount stays empty and FIBERTYPE is rewritten unchanged.
            string fiberCount = "";
            foreach (string strs in parameterString.Split('|'))
            {
                if (strs.IndexOf("FIBERCOUNT=") >= 0)
                {
                    fiberCount = strs.Replace("FIBERCOUNT=", "");
                    break;
                }
            }
            // Appends the count straight onto the FIBERTYPE value. For example,
            // "FIBERTYPE=SM|FIBERCOUNT=12" becomes "FIBERTYPE=SM12|FIBERCOUNT=12". The upload path
            // strips the trailing digits for 41R.
            return Regex.Replace(parameterString, @"FIBERTYPE=([^\|]*)", "FIBERTYPE=${1}" + fiberCount);
        }

        /// <summary>
        /// データ受信スレッド終了処理
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void BackgroundWorkerDownload_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // A thrown exception or a true Result means no usable reply. The not-ready message is
            // shown, progressStart restarts the bar at 0, and failure is reported without touching
            // the grid.
            if (e.Error != null || (e.Result != null && e.Result.GetType() == typeof(bool) && (bool)e.Result))
            {
                FsmText.ShowErrorMessage(FsmText.ERROR_SPLICER_NOT_READY);
                progressStart(0, 100, "");
                FsmUSBComm.EndTransfer();
                enableInputItems(true);
                OnDownloadCompleated(true);
                return;
            }
            else if (!completed)
            {
                // There is no error and no true Result, yet completed is false. The progress bar
                // is closed and failure is reported, again without building a new grid.
                progressEnd();
                FsmUSBComm.EndTransfer();
                enableInputItems(true);
                OnDownloadCompleated(true);
                return;
            }

            // Set Grid
            SetDateGrid(FsmParam.modelName);
            // Save range
            startOfData = pnlIndex.StartNumber;
            // Saved only after SetDateGrid has rebuilt the grid on this UI thread, so the upload
            // range check compares against the records now shown.
            endOfData = pnlIndex.EndNumber;

            progressEnd();
            FsmUSBComm.EndTransfer();
            enableInputItems(true);
            OnDownloadCompleated(false);
        }

        /// <summary>
        /// データ転送スレッド
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void BackgroundWorkerUpload_DoWork(object sender, DoWorkEventArgs e)
        {
            // Clear completed flag
            completed = false;

            // Clear buffer
            FsmUSBComm.ClearBuffer();

            // Set Progress
            BackgroundWorkerUpload.WorkerReportsProgress = true;
            BackgroundWorkerUpload.ReportProgress(0);

            // Get offset splice No.
            int offsetSpliceNo = 1;
            // Grid column c holds record offsetSpliceNo + c, where offsetSpliceNo is read back
            // from the first column's "No.n" header. A first header "No.5" puts record 7 in column
            // 2. If the header cannot be parsed, and on UTY and MEM, the offset stays 1.
            if (identifier == "SPL" || identifier == "HEAT")
            {
                try
                {
                    offsetSpliceNo = int.Parse(((string)DGridViewSettings.Columns[0].HeaderCell.Value).Replace(NUMBERING, ""));
                }
                catch
                { };
            }

            // Index main loop
            for (int i = pnlIndex.StartNumber; i <= pnlIndex.EndNumber; i++)
            {
                // Get Selected Mode Name
                string targetModeName = null;
                if (rowOfModeSelect_ >= 0)
                {
                    // The mode row's value in this record's column selects how each cell's text is
                    // turned into its command form and which duplicate rows count.
                    targetModeName = (string)DGridViewSettings[i - offsetSpliceNo, rowOfModeSelect_].Value;
                }
                // Parameter list main loop
                string param = "";
                // Row j is parameterCollection[j]. In SPL one identifier can sit on several rows:
                // the first is always taken, and a later row replaces it only when it is visible
                // in the target mode, so the last visible row wins.
                for (int j = 0; j < DGridViewSettings.RowCount; j++)
                {
                    // Onlin-y one data
                    DataGridViewCell cell = DGridViewSettings[i - offsetSpliceNo, j];
                    ParameterDefinition definition = parameterCollection[j].definition;

                    // Skip on title
                    if (definition.type == ParameterDefinition.EnParamType.TYPE_CAPTION)
                    {
                        continue;
                    }

                    // If the value is empty
                    if (cell.Value == null || (string)cell.Value == "")
                    {
                        // If the parameter is string
                        if (definition.type == ParameterDefinition.EnParamType.TYPE_STRING)
                        {
                            // Skip
                            param += "|" + definition.identifier + "=";
                            // An empty string parameter is still sent, as "|ID=" with nothing
                            // after it, so the unit receives an empty text.
                            continue;
                        }

                        // When sleevetype & MM transfer is completed
                        else if (definition.identifier == ID_FIBERTYPE)
                        {
                            // An empty fiber type or sleeve type cell ends this record's list at
                            // this row. Any other empty value is simply left out of the command.
                            break;
                        }

                        // When sleevetype & MM transfer is completed
                        else if (definition.identifier == ID_SLEEVETYPE)
                        {
                            break;
                        }

                        continue;
                    }

                    // Set Value
                    if (IsMemoryData)
                    {
                        // Memory V5.1.0 support [2014.09.22]
                        param += "|" + definition.identifier + "=" + definition.ReplaceTextToValue((string)cell.Value, targetModeName);
                    }
                    else
                    {
                        // SM units fiber type replace MMF string [2014.01.30]
                        if (definition.identifier == ID_FIBERTYPE || definition.identifier == ID_SLEEVETYPE)
                        {
                            // A BLANK mode sends the type as BLANK together with MODETITLE1=BLANK
                            // and an empty MODETITLE2, and no further rows of this record are
                            // added.
                            if (targetModeName == "BLANK")
                            {
                                param += "|" + definition.identifier + "=BLANK|MODETITLE1=BLANK|MODETITLE2=";
                                break;
                            }
                        }

                        // SM units select fiber type create SingleMode and Multimode [2014.01.30]
                        if (modelName_ == "41R" && definition.identifier == ID_FIBERTYPE)
                        {
                            // On 41R the trailing digits (the fiber count added at download) are
                            // removed before sending.
                            param += "|" + definition.identifier + "=" + Regex.Replace(definition.ReplaceTextToCommand((string)cell.Value, targetModeName), @"\d+$", "");
                        }
                        else
                        {
                            // Add for each mode(only SPL)
                            if (identifier == "SPL" && param.IndexOf("|" + definition.identifier + "=") >= 0)
                            {
                                // Check input value
                                if (!definition.IsVisible(targetModeName)) { continue; }

                                // Override
                                param = Regex.Replace(param, @"\|" + definition.identifier + @"=[^\|]*", "");
                            }

                            // Sleeve type OP support
                            if (definition.identifier == ID_SLEEVETYPE)
                            {
                                // The sleeve type comes from the sleevetypes cache, not the cell
                                // text; the grid build fills the cache by column, so record i is
                                // at i - offsetSpliceNo.
                                param += "|" + definition.identifier + "=" + sleevetypes[i - offsetSpliceNo];
                            }
                            else
                            {
                                // All other values are converted from display text back to command
                                // form for the record's mode through ReplaceTextToCommand.
                                param += "|" + definition.identifier + "=" + definition.ReplaceTextToCommand((string)cell.Value, targetModeName);
                            }
                        }
                    }
                }

                // Transfer
                if (param != "")
                {
                    string str = "";

                    // Add header
                    if (identifier == "UTY")
                    {
                        str = parameterCollection.setCommand + param;
                    }
                    else
                    {
                        // Indexed tabs put "-n" after the set command; record 7 gives setCommand +
                        // "-7" + "|A=1|B=2". UTY has no number.
                        str = parameterCollection.setCommand + "-" + i.ToString() + param;
                    }

                    // FSM firmware bug fix
                    if (str.Length % 64 == 62)
                    {
                        // The same length rule as the download applies. At remainder 62 after
                        // division by 64, a "0" is placed right after the set command and the text
                        // grows by one character, for example from 62 to 63.
                        if (identifier == "UTY")
                        {
                            str = parameterCollection.setCommand + "0" + param;
                        }
                        else
                        {
                            str = parameterCollection.setCommand + "0-" + i.ToString() + param;
                        }
                    }

                    // Transfer One Data
                    if (identifier != "UTY")
                    {
                        // Padding for 31Series option board
                        System.Threading.Thread.Sleep(10);

                        // Send and receive
                        string ret = FsmUSBComm.SendTextAndReceiveText(str);

                        // Complete or Retry
                        if (ret == null || (ret != FsmUSBComm.ResponseCodes.ACK && ret != "[ACK]"))
                        {
                            // Finish
                            FsmText.ShowErrorMessage(FsmText.ERROR_SPLICER_NOT_READY);
                            // Any reply other than FsmUSBComm.ResponseCodes.ACK or "[ACK]" shows
                            // the message and leaves with completed still false, so the completion
                            // handler reports failure.
                            return;
                        }
                    }
                    else
                    {
                        // The UTY branch regroups the fields into pieces: fields are appended
                        // until a piece passes 480 characters, then the piece is queued. Each
                        // piece is sent with the set command as its header and must be
                        // acknowledged.
                        ArrayList pieces = new ArrayList();
                        string strtemp = "";
                        foreach (string s in param.Split('|'))
                        {
                            if (s != "")
                            {
                                strtemp += "|" + s;
                                if (strtemp.Length > 480)
                                {
                                    pieces.Add(strtemp);
                                    strtemp = "";
                                }
                            }
                        }
                        // Fields left over after the last full piece make one more, shorter piece.
                        if (strtemp != "") { pieces.Add(strtemp); }
                        // Only UTY reaches this branch, so headers is the bare set command.
                        string headers = parameterCollection.setCommand;
                        if (identifier != "UTY")
                        {
                            headers += "-" + i;
                        }
                        foreach (string s in pieces)
                        {
                            string ret = FsmUSBComm.SendTextAndReceiveText(headers + s);
                            if (ret == null || (ret != FsmUSBComm.ResponseCodes.ACK && ret != "[ACK]"))
                            {
                                FsmText.ShowErrorMessage(FsmText.ERROR_SPLICER_NOT_READY);
                                return;
                            }
                        }
                    }
                    // Update Progress
                    BackgroundWorkerUpload.ReportProgress(100 * (i - pnlIndex.StartNumber + 1) / pnlIndex.Count);
                }
            }

            // completed
            BackgroundWorkerUpload.ReportProgress(100);
            // Set only after the loop finishes without a refused reply; an early return leaves it
            // false.
            completed = true;
        }

        /// <summary>
        /// アップデートスレッドの終了処理
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void BackgroundWorkerUpload_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // OnUploadCompleated gets true when the upload failed, as the download callback and
            // the refusals in btnUpload_Click do.
            if (completed)
            {
                progressEnd();
                FsmUSBComm.EndTransfer();
                enableInputItems(true);
                OnUploadCompleated(false);
                return;
            }
            else
            {
                progressEnd();
                FsmUSBComm.EndTransfer();
                enableInputItems(true);
                OnUploadCompleated(true);
                return;
            }

        }

        /// <summary>
        /// グリッドデータ内容保存
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void BackgroundWorkerSave_DoWork(object sender, DoWorkEventArgs e)
        {
            // Set Progress
            BackgroundWorkerSave.WorkerReportsProgress = true;
            // completed is cleared first so that an exception from ConvertValuesToString leaves it
            // false. The text then replaces slot 0 of tmpDataStrings_, so the array must already
            // exist from a download or load.
            completed = false;

            // Get Strings Data
            tmpDataStrings_[0] = ConvertValuesToString();
            BackgroundWorkerSave.ReportProgress(100);

            completed = true;
        }

        /// <summary>
        /// 保存ダイアログ終了処理
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void BackgroundWorkerSave_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            try
            {
                // A CompressException is the single failure path. An unfinished conversion and a
                // true return from GZipCompress both end in the failure message, and finally still
                // ends the transfer and enables inputs.
                if (!completed) { throw new CompressException(""); }
                // Encoding.ASCII turns any character outside ASCII into "?", so only ASCII text is
                // saved faithfully.
                byte[] original = Encoding.ASCII.GetBytes(tmpDataStrings_[0]);
                byte[] compressed = null;
                if (Compress.GZipCompress(original, ref compressed))
                {
                    throw new CompressException("");
                }
                Compress.WriteFileStream(saveloadFileName, compressed);
            }
            catch (CompressException)
            {
                FsmText.ShowErrorMessage(FsmText.MESSAGE_FAILURE);
            }
            finally
            {
                progressEnd();
                FsmUSBComm.EndTransfer();
                enableInputItems(true);
            }
        }


        /// <summary>
        /// 読み込みスレッド
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void BackgroundWorkerLoad_DoWork(object sender, DoWorkEventArgs e)
        {
            // Set Progress
            BackgroundWorkerLoad.WorkerReportsProgress = true;
            completed = false;

            // Load file, Decript and Decompless
            try
            {
                // Open and Read from file
                byte[] filebuffer = Compress.ReadFileStream(saveloadFileName);
                // A buffer of 1024*1000*10 = 10,240,000 bytes is handed to GZipDecompress. As in
                // the save path, a true return is treated as failure.
                byte[] compressed = new byte[1024*1000*10];
                if (Compress.GZipDecompress(filebuffer, ref compressed))
                {
                    throw new CompressException("");
                }

                // Encoding
                string extractedString = Encoding.ASCII.GetString(compressed);

                // Fromat
                string[] splittedStrings = extractedString.Split(new string[] { "\0" + identifier }, StringSplitOptions.None);
                // A saved text starts and ends with "\0" plus the tab identifier, so splitting on
                // that marker gives exactly three parts for a file of this tab. A file written by
                // another tab, such as HEAT loaded into SPL, gives one part and is refused.
                if (splittedStrings.Length != 3)
                {
                    throw new CompressException("");
                }
                // Only the middle part is kept, in slot 0, for the completion handler to hand to
                // SetStringSetting.
                tmpDataStrings_ = new string[] {splittedStrings[1]};
            }
            catch (CompressException)
            {
                // Any other exception ends DoWork as e.Error with completed still false, and the
                // completion handler treats it the same way.
                e.Result = true;
                return;
            }

            // Data transer
            BackgroundWorkerLoad.ReportProgress(100);
            completed = true;
 
        }

        /// <summary>
        /// 読み込みスレッド終了処理
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void BackgroundWorkerLoad_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // On failure the grid is cleared and the file-not-proper message is shown. On success
            // the file body in slot 0 goes to SetStringSetting with an empty version and the
            // "Grid" tag; that call replaces tmpDataStrings_ with one slot per record and rebuilds
            // the grid.
            if (!completed)
            {
                FsmText.ShowErrorMessage(FsmText.ERROR_FILE_NOT_PROPER);
                ClearGrid();
                FsmUSBComm.EndTransfer();
                enableInputItems(true);
                progressEnd();
                return;
            }

            // Get values
            SetStringSetting(tmpDataStrings_[0],"","Grid");

            // Save range
            startOfData = pnlIndex.StartNumber;
            endOfData = pnlIndex.EndNumber;

            FsmUSBComm.EndTransfer();
            enableInputItems(true);
            progressEnd();
        }

        /// <summary>
        /// Excel書き込みスレッド
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void BackgroundWorkerExcel_DoWork(object sender, DoWorkEventArgs e)
        {

            // Initialize
            C1FlexGrid editgrid = new C1FlexGrid();
            int count;

            // Set Progress
            BackgroundWorkerExcel.WorkerReportsProgress = true;

            // counts
            int counts = (DGridViewSettings.ColumnCount / EXCEL_MAX);
            // Writes one output file per block of EXCEL_MAX columns. Blocks 0..counts-1 are full
            // and the last block takes the rest: 300 columns give blocks of 255 and 45.
            for (int no = 0; no <= counts; no++)
            {
                editgrid.Clear();
                // editgrid is reused for each file, so Clear empties it and the header column is
                // set to 210 pixels wide again.
                editgrid.Cols[1].Width = 210;
                if (no == counts)
                {
                    count = DGridViewSettings.ColumnCount - no * EXCEL_MAX;
                }
                else
                {
                    count = EXCEL_MAX;
                }
                // Two extra rows and columns are added. Row 1 takes the column headers, column 1
                // the row headers, and values start at [2,2], leaving row 0 and column 0 empty.
                editgrid.Rows.Count = DGridViewSettings.RowCount + 2;
                editgrid.Cols.Count = count + 2;
                // The grid's top-left header text, which MEM grids set to the memory-number label,
                // goes into the corner of the headers.
                editgrid[1, 1] = DGridViewSettings.TopLeftHeaderCell.Value;
                // VarName, UnitName
                for (int i = 0; i < DGridViewSettings.RowCount; i++)
                {
                    editgrid[i + 2, 1] = DGridViewSettings.Rows[i].HeaderCell.Value;
                }
                // No.
                for (int i = 0; i < count; i++)
                {
                    editgrid[1, i + 2] = DGridViewSettings.Columns[i + no * EXCEL_MAX].HeaderText;
                    editgrid.Cols[i + 2].Width = DGridViewSettings.Columns[i + no * EXCEL_MAX].Width;
                }

                // Values
                for (int i = 0; i < count; i++)
                {
                    for (int j = 0; j < DGridViewSettings.RowCount; j++)
                    {
                        // SM units show hide mode
                        if (identifier == "SPL" && !parameterCollection[j].definition.IsVisible((string)DGridViewSettings[i + no * EXCEL_MAX, rowOfModeSelect_].Value))
                        {
                            // On SPL, a parameter that is not visible for the mode in that
                            // record's mode row is exported as an empty cell, so hidden values do
                            // not reach the file.
                            editgrid[j + 2, i + 2] = "";
                            continue;
                        }
                        editgrid[j + 2, i + 2] = DGridViewSettings[i + no * EXCEL_MAX, j].Value;
                    }
                    // Update Main loop
                    BackgroundWorkerExcel.ReportProgress(100 * (i + no * 256) / DGridViewSettings.ColumnCount);
                }
                // Name
                string filename;
                // The first file uses the chosen name. Later ones drop the last four characters
                // and add "_n.xls": data.xls, data_2.xls, data_3.xls.
                if (no == 0)
                {
                    filename = saveloadFileName;
                }
                else
                {
                    filename = saveloadFileName.Substring(0, saveloadFileName.Length - 4) + "_" + (no + 1).ToString() + ".xls";
                }
                // Save
                editgrid.SaveExcel(filename);
            }

            // Update grid end
            BackgroundWorkerExcel.ReportProgress(100);
            completed = true;
        }

        /// <summary>
        /// エクセルスレッド終了処理
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void BackgroundWorkerExcel_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // The failure message depends on completed, which DoWork sets to true after the last
            // file is written.
            if (!completed) { FsmText.ShowErrorMessage(FsmText.MESSAGE_FAILURE); }

            FsmUSBComm.EndTransfer();
            enableInputItems(true);
            progressEnd();
        }

        /// <summary>
        /// Excel書き込み
        /// </summary>
        /// <param name="fileName"></param>
        /// <param name="sheetName"></param>
        public void SaveDataToExcel(string fileName, string sheetName)
        {

            // Initialize
            C1FlexGrid editgrid = new C1FlexGrid();
            // Builds the same blocks of EXCEL_MAX columns as BackgroundWorkerExcel_DoWork, but on
            // the caller's thread and into the given file and sheet. The corner header and the
            // value column widths are not copied here.
            int count;

            // Set Progress
            BackgroundWorkerExcel.WorkerReportsProgress = true;

            // counts
            int counts = (DGridViewSettings.ColumnCount / EXCEL_MAX);
            for (int no = 0; no <= counts; no++)
            {
                editgrid.Clear();
                editgrid.Cols[1].Width = 210;
                if (no == counts)
                {
                    count = DGridViewSettings.ColumnCount - no * EXCEL_MAX;
                }
                else
                {
                    count = EXCEL_MAX;
                }
                editgrid.Rows.Count = DGridViewSettings.RowCount + 2;
                editgrid.Cols.Count = count + 2;
                // VarName, UnitName
                for (int i = 0; i < DGridViewSettings.RowCount; i++)
                {
                    editgrid[i + 2, 1] = DGridViewSettings.Rows[i].HeaderCell.Value;
                }
                // No.
                for (int i = 0; i < count; i++)
                {
                    editgrid[1, i + 2] = DGridViewSettings.Columns[i + no * EXCEL_MAX].HeaderText;
                }

                // Values
                for (int i = 0; i < count; i++)
                {
                    for (int j = 0; j < DGridViewSettings.RowCount; j++)
                    {
                        // SM units show hide mode
                        if (identifier == "SPL" && !parameterCollection[j].definition.IsVisible((string)DGridViewSettings[i + no * EXCEL_MAX, rowOfModeSelect_].Value))
                        {
                            editgrid[j + 2, i + 2] = "";
                            continue;
                        }
                        editgrid[j + 2, i + 2] = DGridViewSettings[i + no * EXCEL_MAX, j].Value;
                    }
                    // Update Main loop
                    BackgroundWorkerExcel.ReportProgress(100 * (i + no * 256) / DGridViewSettings.ColumnCount);
                }
                // Name
                string filename;
                if (no == 0)
                {
                    filename = fileName;
                }
                else
                {
                    // Later blocks get "_n.xls" in place of the last four characters of fileName,
                    // as in the worker version.
                    filename = fileName.Substring(0, fileName.Length - 4) + "_" + (no + 1).ToString() + ".xls";
                }
                // Save
                editgrid.SaveExcel(filename, sheetName);
            }

            // Update grid end
            BackgroundWorkerExcel.ReportProgress(100);
            completed = true;
        }

        #endregion

        #region Convert to TextData
        /// <summary>
        /// 現在のデータを電文化（メモリ関数の有無で切り替える）
        /// </summary>
        /// <returns></returns>
        public string ConvertValuesToString()
        {
            // Both forms produce the same framed text that SetStringSetting reads. MEM saves the
            // records as they were received or loaded; settings tabs rebuild each record from the
            // grid cells.
            if (IsMemoryData)
            {
                return ConvertValuesToStringMem();
            }
            else
            {
                return ConvertValuesToStringStd();
            }
        }

        /// <summary>
        /// 現在のデータを電文化
        /// </summary>
        /// <returns></returns>
        public string ConvertValuesToStringStd()
        {
            // Get start and end index
            string startIndex = null, endIndex = null;
            // With the panel disabled, the range is written as 0..0 and the panel is reset to
            // 1..1. The reset goes through Invoke because this runs on the save worker thread.
            if (pnlIndex.IsEnable)
            {
                startIndex = pnlIndex.StartNumber.ToString();
                endIndex = pnlIndex.EndNumber.ToString();
            }
            else
            {
                DelTouchControl del = new DelTouchControl(() =>
                {
                    pnlIndex.SetRange(1, 1);
                });
                Invoke(del);
                startIndex = "0"; endIndex = "0";
            }

            // Header
            string str = "\0" + identifier;
            // The text is framed as "\0ID\0InfoModel=...|HeaterType=NONE|SN=s|EN=e\0Info\0Value",
            // then the records, then "\0Value\0ID". "\0InfoModel" holds the "\0Info" marker, so
            // splitting on "\0Info" yields the Model/SN/EN part as the middle piece. Records 1..2
            // give "\0Value1\0=|A=x...\0|2\0=|A=y...\0Value".
            str += "\0InfoModel=" + modelName_ + "|HeaterType=NONE|SN=" + startIndex + "|EN=" + endIndex + "\0Info";
            str += "\0Value";

            // Get offset splice No.
            int offsetSpliceNo = 1;
            if (identifier == "SPL" || identifier == "HEAT")
            {
                try
                {
                    offsetSpliceNo = int.Parse(((string)DGridViewSettings.Columns[0].HeaderCell.Value).Replace(NUMBERING, ""));
                }
                catch
                { };
            }

            // Index main loop
            for (int i = pnlIndex.StartNumber; i <= pnlIndex.EndNumber; i++)
            {
                string targetModeName = null;
                // The mode is read only when the panel is enabled; otherwise targetModeName stays
                // null for every parameter.
                if (pnlIndex.IsEnable && rowOfModeSelect_ >= 0)
                {
                    targetModeName = (string)DGridViewSettings[i - offsetSpliceNo, rowOfModeSelect_].Value;
                }

                // Header
                string columnName = "Value";
                if (pnlIndex.IsEnable)
                {
                    // Strip column tag
                    columnName = DGridViewSettings.Columns[i - offsetSpliceNo].HeaderText.Replace(NUMBERING, ""); 
                }
                str += columnName + "\0=";

                // Parameter list main loop
                string param = "";
                // Unlike the upload, every non-caption parameter is written, empty cells included.
                // The same SPL rule applies for identifiers on several rows, and the sleeve type
                // is taken from the sleevetypes cache.
                for (int j = 0; j < parameterCollection.Count; j++)
                {
                    ParameterDefinition definition = parameterCollection[j].definition;

                    // Skip on title
                    if (definition.type == ParameterDefinition.EnParamType.TYPE_CAPTION)
                    {
                        continue;
                    }

                    // Add for each mode(only SPL)
                    if (identifier == "SPL" && param.IndexOf("|" + definition.identifier + "=") >= 0)
                    {
                        // Check input value
                        if (!definition.IsVisible(targetModeName)) { continue; }

                        // Override
                        param = Regex.Replace(param, @"\|" + definition.identifier + @"=[^\|]*", "");
                    }

                    // Sleeve type OP support
                    if (definition.identifier == ID_SLEEVETYPE)
                    {
                        // The sleeve cache is filled by column (SetDataGridStd), so record i is at
                        // i - offsetSpliceNo.
                        param += "|" + definition.identifier + "=" + sleevetypes[i - offsetSpliceNo];
                    }
                    else
                    {
                        param += "|" + definition.identifier + "=" + definition.ReplaceTextToCommand((string)DGridViewSettings[i - offsetSpliceNo, j].Value, targetModeName);
                    }
                }
                // Records are separated by "\0|", and the last one is followed directly by the
                // footer.
                str += param;

                // Last Data
                if (i == pnlIndex.EndNumber) { break; }

                // Add delimita (for not last data)
                str += "\0|";
            }

            // Footer
            str += "\0Value";
            str += "\0" + identifier;

            return str;
        }
        #endregion

        #region Convert to TextDataForMem

        /// <summary>
        /// メモリ関数のみ表示する際の電文化
        /// </summary>
        /// <returns></returns>
        public string ConvertValuesToStringMem()
        {
            // Get start and end index
            string startIndex = null, endIndex = null;
            // The memory form always writes the panel's own range and takes no values from the
            // grid cells.
            startIndex = pnlIndex.StartNumber.ToString();
            endIndex = pnlIndex.EndNumber.ToString();

            // Header
            string str = "\0" + identifier;
            str += "\0InfoModel=" + modelName_ + "|HeaterType=NONE|SN=" + startIndex + "|EN=" + endIndex + "\0Info";
            str += "\0Value";

            // Index main loop
            for (int i = pnlIndex.StartNumber; i <= pnlIndex.EndNumber; i++)
            {
                // Header
                string columnName = "Value";
                if (pnlIndex.IsEnable)
                {
                    // Record headers count from MinStartNumber: MinStartNumber 1 and record 5 give
                    // "5". With the panel disabled each header is "Value".
                    columnName = (i - pnlIndex.MinStartNumber + 1).ToString();
                }
                // The record body is the raw string from MemoryBuffer, the copy taken when the
                // memory grid was built. Grid display changes such as units, decimal sign and date
                // layout therefore never reach the file.
                str += columnName + "\0=";

                // Parameter list main loop
                str += MemoryBuffer[i - pnlIndex.StartNumber];

                // Last Data
                if (i == pnlIndex.EndNumber) { break; }

                // Add delimita (for not last data)
                str += "\0|";
            }

            // Footer
            str += "\0Value";
            str += "\0" + identifier;

            return str;
        }
        #endregion

        #region SetStringToGrid
        /// <summary>
        /// Convert from String To Grid Data
        /// </summary>
        /// <param name="s"></param>
        /// <param name="utilVer"></param>
        /// <param name="datatag"></param>
        public void SetStringSetting(string s, string utilVer, string datatag)
        {
            // Rebuilds the grid from saved text. The piece between the two "\0Info" markers gives
            // Model, HeaterType, SN and EN, and the piece between the two "\0Value" markers gives
            // the records. Any missing piece or unparsable number ends the transfer and the
            // progress bar and returns without touching the grid.
            string[] tempStrings;
            string parameterBuffer = "";
            string dataBuffer = "";

            // Get Parameter Buffer
            tempStrings = s.Split(new string[] { "\0Info" }, StringSplitOptions.None);
            // Split yields three parts only when the marker occurs twice. The first occurrence is
            // the start of "\0InfoModel", so the middle part starts at "Model=".
            if (tempStrings.Length == 3)
            {
                parameterBuffer = tempStrings[1];
            }

            // Get Data Buffer
            tempStrings = s.Split(new string[] { "\0Value" }, StringSplitOptions.None);
            if (tempStrings.Length == 3)
            {
                dataBuffer = tempStrings[1];
            }

            // Check input value
            if (dataBuffer == "" || parameterBuffer == "")
            {
                // progressEnd is raised through Invoke so it runs on the tab's UI thread,
                // whichever thread calls this method.
                FsmUSBComm.EndTransfer();
                Invoke(progressEnd);
                return;
            }

            // Get model and index
            tempStrings = SearchString(parameterBuffer, new string[] { "Model", "HeaterType", "SN", "EN" });
            // SearchString returns null unless all four names were found;
            // "Model=41S|HeaterType=NONE|SN=1|EN=3" gives {41S, NONE, 1, 3}.
            if (tempStrings == null)
            {
                FsmUSBComm.EndTransfer();
                Invoke(progressEnd); return;
            }

            // Abstract parameter list
            string model = tempStrings[0];

            // Set Tempstrings
            Serial = null;

            // Abstract index
            int startIndex, endIndex;
            try
            {
                startIndex = int.Parse(tempStrings[2]);
                endIndex = int.Parse(tempStrings[3]);
            }
            catch
            {
                FsmUSBComm.EndTransfer();
                Invoke(progressEnd);
                return;
            }
            // A saved 0, written when the index panel was disabled, stands for record 1, so SN=0,
            // EN=0 becomes range 1..1.
            if (startIndex == 0) { startIndex = 1; }
            if (endIndex == 0) { endIndex = 1; }
            startOfData = startIndex;
            endOfData = endIndex;
            // CHECK
            modelName_ = model;
            // Setting the panel to the file's range makes Count and StartNumber below describe the
            // file: SN=3, EN=5 gives three slots for records 3, 4 and 5. The model name also comes
            // from the file, and it selects the parameter table.
            Invoke(new Action<int, int>(pnlIndex.SetRange), startIndex, endIndex);
            tmpDataStrings_ = new string[pnlIndex.Count];
            // Set tmp value
            tempStrings = dataBuffer.Split(new string[] { "\0|" }, StringSplitOptions.None);
            if (utilVer == "1.0.1.0" && datatag == "Utility")
            {
                int i = 0;
                int spliceNum = 1;
                while (i < tempStrings.Length)
                {
                    string[] parts = tempStrings[i].Split(new string[] { "\0=" }, StringSplitOptions.None);
                    tmpDataStrings_[spliceNum - pnlIndex.StartNumber] = parts[1];
                    i++;
                    spliceNum++;
                }
            }
            else
            {
                for (int i = 0; i < tempStrings.Length; i++)
                {
                    // Each record reads "header\0=|ID=v|...", and parts[1] is the field list that
                    // SetDateGrid later loads.
                    string[] parts = tempStrings[i].Split(new string[] { "\0=" }, StringSplitOptions.None);
                    // Otherwise the text before "\0=" is parsed as the absolute record number; a
                    // value outside the new range throws. "Value" (written with the index panel
                    // off) takes the records in order.
                    int recordNo;
                    tmpDataStrings_[int.TryParse(parts[0], out recordNo) ? recordNo - pnlIndex.StartNumber : i] = parts[1];
                }
            }

            if (string.CompareOrdinal(utilVer, "1.0.3.0") <= 0)
            {
                if (datatag == "Heat")
                {

                    for (int i = 0; i < tempStrings.Length; i++)
                    {
                        tmpDataStrings_[i] =
                        tmpDataStrings_[i].Replace("SLEEVETYPE=28MMF", "SLEEVETYPE=FUSE2/3_STFC");
                        tmpDataStrings_[i] =
                        tmpDataStrings_[i].Replace("SLEEVETYPE=45MMF", "SLEEVETYPE=FUSE2/3_SCLC");
                    }
                }
            }


            // Update grid
            Invoke(new Action<string>(SetDateGrid), model);
        }
        #endregion

        #region DataGrid Setting
        /// <summary>
        /// Create grid
        /// </summary>
        public void SetDateGrid(string modelName)
        {
            // MEM tabs build one row per record, or one per fiber for 41R (IsMassSplicer).
            // Settings tabs clear the grid first and build one column per record.
            if (IsMemoryData) { 
                if(IsMassSplicer()){
                    SetDateGridMemForMass(modelName);
                }else{
                    SetDataGridMem(modelName); 
                }
            }
            else { ClearGrid(); SetDataGridStd(modelName); }
        }

        /// <summary>
        /// データグリッドを生成（通常用）
        /// </summary>
        public void SetDataGridStd(string modelName)
        {
            // Main Loop
            Invoke(progressUpdate, 0);

            // Set Parameter
            DGridViewSettings.RowHeadersVisible = true;
            // These view settings are applied on every build because ClearGrid hides the headers.
            // Edits start only with F2, and clicks open lists and dialogs through the mouse
            // handlers.
            DGridViewSettings.ColumnHeadersVisible = true;
            DGridViewSettings.EditMode = DataGridViewEditMode.EditOnF2;
            DGridViewSettings.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.AutoSizeToAllHeaders;
            DGridViewSettings.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            DGridViewSettings.GridColor = DCVisual.GridCell.COLOR_BORDER;
            DownCell.ResetPosition();

            // Different from FPL & FSM41
            DGridViewSettings.ColumnCount = pnlIndex.Count;
            // Columns are records and rows are parameters in parameterCollection order. Header
            // cells come from pnlIndex and the definitions.
            DGridViewSettings.RowCount = parameterCollection.Count;

            // Display options tooltips
            DGridViewSettings.ShowCellToolTips = false;

            // Cell Defalt Style
            DGridViewSettings.DefaultCellStyle.Font = DCVisual.GridCell.FONT_CELL;
            // The default fore and back colors are the same disabled color, so any cell that
            // SetCell does not restyle shows no readable text.
            DGridViewSettings.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight;
            DGridViewSettings.DefaultCellStyle.BackColor = DCVisual.GridCell.COLOR_BACK_DISABLE;
            DGridViewSettings.DefaultCellStyle.ForeColor = DCVisual.GridCell.COLOR_BACK_DISABLE;
            DGridViewSettings.DefaultCellStyle.SelectionBackColor = DCVisual.GridCell.COLOR_BACK_DISABLE;
            DGridViewSettings.DefaultCellStyle.SelectionForeColor = DCVisual.GridCell.COLOR_BACK_DISABLE;
            DGridViewSettings.ColumnHeadersDefaultCellStyle.Font = DCVisual.GridCell.FONT_CELL;
            DGridViewSettings.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
            DGridViewSettings.RowHeadersDefaultCellStyle.Font = DCVisual.GridCell.FONT_CELL;
            DGridViewSettings.RowHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft;

            // Setting No Cells
            if (pnlIndex.EndNumber >= 1)
            {
                // Columns are named "No.n" after their record number, which the upload,
                // ConvertValuesToStringStd and roundIndexStd parse back. HEAT columns are 200
                // pixels wide, others 136.
                for (int i = pnlIndex.StartNumber; i <= pnlIndex.EndNumber; i++)
                {
                    DataGridViewColumn col = DGridViewSettings.Columns[i - pnlIndex.StartNumber];
                    col.HeaderText = NUMBERING + i;
                    col.Width = identifier == "HEAT" ? 200 : 136;
                    col.SortMode = DataGridViewColumnSortMode.NotSortable;
                }
            }
            else
            {
                // With EndNumber below 1, only the first column is sized, and it keeps its default
                // header.
                DataGridViewColumn col = DGridViewSettings.Columns[0];
                col.Width = 136;
                col.SortMode = DataGridViewColumnSortMode.NotSortable;
            }

            // Mode (SM Only)
            rowOfModeSelect_ = -1;

            // Setting Value Cells
            string titleSpace = "";
            for (int i = 0; i < parameterCollection.Count; i++)
            {
                ParameterDefinition definition = parameterCollection[i].definition;
                DataGridViewRow row = DGridViewSettings.Rows[i];
                // Common
                row.Height = 20;
                if (definition.type == ParameterDefinition.EnParamType.TYPE_CAPTION)
                {
                    row.HeaderCell.Value = definition.name;
                    row.HeaderCell.Style.Font = DCVisual.GridCell.FONT_TITLE_CELL;
                    row.HeaderCell.Style.BackColor = System.Drawing.Color.DarkGray;
                    // Rows after the first caption get a two-space indent in their header, and a
                    // defined unit is shown as "name [unit]".
                    titleSpace = "  ";
                }
                else
                {
                    row.HeaderCell.Value = titleSpace + definition.name;
                    if (definition.unit != null && definition.unit != "")
                    {
                        row.HeaderCell.Value += " [" + definition.unit + "]";
                    }
                }
                // For mode setting
                if ((definition.identifier == ID_FIBERTYPE && identifier == "SPL") || (definition.identifier == ID_SLEEVETYPE && identifier == "HEAT"))
                {
                    // The mode row is FIBERTYPE on SPL and SLEEVETYPE on HEAT. On other tabs
                    // rowOfModeSelect_ stays -1.
                    rowOfModeSelect_ = i;
                }
            }
            for (int i = 0; i < pnlIndex.Count; i++)
            {
                // Row
                parameterCollection.SetValues(tmpDataStrings_[i]);                
                // SetValues loads record i into the shared ParameterCollection from FsmParam, so
                // parameterCollection[j].value refers to this record only until the next pass. The
                // mode name read from it decides visibility, editability, text conversion and list
                // items.
                selectedMode = parameterCollection.GetModeName(rowOfModeSelect_);
                for (int j = 0; j < parameterCollection.Count; j++)
                {
                    ParameterDefinition definition = parameterCollection[j].definition;
                    DataGridViewCell cell = DGridViewSettings[i, j];

                    // Title
                    if (definition.type == ParameterDefinition.EnParamType.TYPE_CAPTION)
                    {
                        SetCell(cell, false, false, false);
                        cell.Style.BackColor = DCVisual.GridCell.COLOR_BACK_TITLE;
                        cell.Style.SelectionBackColor = cell.Style.BackColor;
                    }
                    // Value
                    else
                    {
                        // Convert for disply
                        string str = definition.ReplaceCommandToText(parameterCollection[j].value, selectedMode);

                        // Allocate sleevetype
                        if (definition.identifier == ID_SLEEVETYPE)
                        {
                            // The raw sleeve value is cached per column in sleevetypes (30 slots),
                            // because the upload and save send that cached value instead of the
                            // cell text.
                            sleevetypes[i] = parameterCollection[j].value;
                        }

                        // Set Cell Attribute
                        bool visible = definition.IsVisible(selectedMode);
                        bool editable = definition.IsEditable(selectedMode);
                        // A visible parameter gets its full style from SetCell. An invisible one
                        // only becomes read-only and keeps the default same-color style, so its
                        // text is present but cannot be read.
                        if (visible)
                        {
                            SetCell(cell, visible, editable, definition.IsNumeral(), str);
                        }
                        else
                        {
                            cell.ReadOnly = true;
                            cell.Value = str;
                        }

                        // Selective
                        if (definition.type == ParameterDefinition.EnParamType.TYPE_ENUM && definition.IsVisible(selectedMode))
                        {
                            // Visible list parameters become combo cells built for this record's
                            // mode, and each combo replaces the text cell through ReplaceCell.
                            DataGridViewComboBoxCell comboBox = CreateComboBox(definition, cell, str);

                            // Fibertype or sleevetype not BLANK
                            if (DGridViewSettings.Columns[i].HeaderCell.Value != null && (string)DGridViewSettings.Columns[i].HeaderCell.Value == NUMBERING + "1")
                            {
                                // The column headed "No.1" offers no BLANK fiber or sleeve type,
                                // so the first record cannot be blanked from the list.
                                if (definition.identifier == ID_FIBERTYPE || definition.identifier == ID_SLEEVETYPE)
                                {
                                    comboBox.Items.Remove("BLANK");
                                }
                            }

                            // for 41R
                            if (modelName_ == "41R" && definition.identifier == ID_FIBERTYPE)
                            {
                                // for SM,MM
                                object[] tmpArray = new object[comboBox.Items.Count];
                                // The items are copied first because removing from the collection
                                // being enumerated would invalidate the loop. With locale JAPAN,
                                // entries starting with "MM" are dropped; otherwise those starting
                                // with "GI" are.
                                comboBox.Items.CopyTo(tmpArray, 0);
                                foreach (string line in tmpArray)
                                {
                                    // MM -> SM
                                    if (((TabFormParameter)parent_).Locale == "JAPAN")
                                    {
                                        if (line.IndexOf("MM") == 0)
                                        {
                                            comboBox.Items.Remove(line);
                                        }
                                    }
                                    else
                                    {
                                        if (line.IndexOf("GI") == 0)
                                        {
                                            comboBox.Items.Remove(line);
                                        }
                                    }
                                }
                            }


                            // Overwrite
                            ReplaceCell(i, j, comboBox);
                        }
                    }
                }
                // Progress is reported after each record is built: four records report 0, 25, 50
                // and 75, and the completion handlers close the bar.
                Invoke(progressUpdate, (int)(100.0 * i / pnlIndex.Count));
            }
        }

        /// <summary>
        /// Replace a cell: Mono's DataGridView indexer inserts the new cell before the old one
        /// (the row grows), .NET Framework's replaces it; the old cell left behind is removed.
        /// </summary>
        private void ReplaceCell(int column, int row, DataGridViewCell cell)
        {
            DataGridViewCellCollection cells = DGridViewSettings.Rows[row].Cells;
            int count = cells.Count;
            DGridViewSettings[column, row] = cell;
            // For example, a row with 5 cells that has 6 after the assignment holds the new cell
            // at column and the old one at column + 1. The old one is removed so the row again has
            // 5.
            if (cells.Count > count) { cells.RemoveAt(column + 1); }
        }

        /// <summary>
        /// Create ComboBox
        /// </summary>
        /// <param name="definition"></param>
        /// <param name="cell"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        private DataGridViewComboBoxCell CreateComboBox(ParameterDefinition definition, DataGridViewCell cell, string value)
        {
            // Create combobox
            DataGridViewComboBoxCell comboBox = new DataGridViewComboBoxCell();

            // Convert Value (Command -> Text) and add
            string[] tempStrings= new string[0];
            // LANGUAGE lists follow the parent's locale. Every other list comes from the current
            // selectedMode field, which the caller must set first.
            if (definition.identifier == "LANGUAGE")
            {
                tempStrings = definition.GetLanguageList(((TabFormParameter)parent_).Locale);
            }
            else
            {
                tempStrings = definition.GetValueList(selectedMode);
            }
            comboBox.Items.AddRange(tempStrings);

            // Cell Style
            comboBox.Style = cell.Style;

            // Set initial value
            if (value != null && value != "")
            {
                // A value missing from the list is added, because a DataGridViewComboBoxCell whose
                // Value is not among its Items raises a DataError when displayed.
                if (Array.IndexOf(tempStrings, value) < 0)
                {
                    comboBox.Items.Add(value);
                }
                comboBox.Value = value;
            }
            return comboBox;
        }

        /// <summary>
        /// A text cell with all four colors set to the disabled background. ResetColumn uses it for
        /// list parameters hidden in the new mode, so the value stays in the cell but is not
        /// readable.
        /// </summary>
        private DataGridViewTextBoxCell CreateHiddenCell(DataGridViewCell cell, string value)
        {
            DataGridViewTextBoxCell hiddenCell = new DataGridViewTextBoxCell();
            hiddenCell.Style = cell.Style;
            hiddenCell.Style.BackColor = DCVisual.GridCell.COLOR_BACK_DISABLE;
            hiddenCell.Style.ForeColor = DCVisual.GridCell.COLOR_BACK_DISABLE;
            hiddenCell.Style.SelectionBackColor = DCVisual.GridCell.COLOR_BACK_DISABLE;
            hiddenCell.Style.SelectionForeColor = DCVisual.GridCell.COLOR_BACK_DISABLE;
            hiddenCell.Value = value;
            return hiddenCell;
        }

        public void SetDataGridMem(string modelName)
        {
			// Formatting 1.1 in the current culture and removing the 1s leaves the decimal
			// separator: "1,1" gives ",". Received values use "." and are converted to it below.
			string dec = 1.1.ToString().Replace("1", "");

            // Copy to buffer
            MemoryBuffer = new string[tmpDataStrings_.Length];
            // Raw records are copied to MemoryBuffer, which ConvertValuesToStringMem saves
            // unchanged.
            for (int i = 0; i < tmpDataStrings_.Length; i++) { MemoryBuffer[i] = tmpDataStrings_[i]; }

            // Main Loop
            Invoke(progressUpdate, 0);

            // Set Parameter
            DGridViewSettings.RowHeadersVisible = true;
            DGridViewSettings.ColumnHeadersVisible = true;
            DGridViewSettings.EditMode = DataGridViewEditMode.EditOnF2;
            DGridViewSettings.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.AutoSizeToDisplayedHeaders;
            DGridViewSettings.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            DGridViewSettings.GridColor = DCVisual.GridCell.COLOR_BORDER;
            DownCell.ResetPosition();

            // Counts
            int errorCounts = GetErrorCount(tmpDataStrings_); 
            // The ERR parameter spreads over errorCounts columns starting at its own, hence one
            // column per parameter plus errorCounts - 1. For example, 10 parameters and at most 3
            // error codes give 12 columns.
            DGridViewSettings.ColumnCount = parameterCollection.Count+errorCounts-1;
            // One row per memory record, headed "No.n"; roundIndexMem reads those headers back.
            DGridViewSettings.RowCount = pnlIndex.Count;

            // For corner top-left cell
            DGridViewSettings.TopLeftHeaderCell.Value = FsmText.MESSAGE_MEMORY_NO;
            DGridViewSettings.TopLeftHeaderCell.Style.Font = DCVisual.GridCell.FONT_TITLE_CELL_FOR_MEM;
            DGridViewSettings.TopLeftHeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter;

            // Setting Cells
            DGridViewSettings.DefaultCellStyle.Font = DCVisual.GridCell.FONT_CELL;
            DGridViewSettings.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
            DGridViewSettings.ColumnHeadersDefaultCellStyle.Font = DCVisual.GridCell.FONT_TITLE_CELL;
            DGridViewSettings.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
            DGridViewSettings.RowHeadersDefaultCellStyle.Font = DCVisual.GridCell.FONT_TITLE_CELL_FOR_MEM;
            DGridViewSettings.RowHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft;
            if (pnlIndex.EndNumber > 0)
            {
                for (int i = pnlIndex.StartNumber; i <= pnlIndex.EndNumber; i++)
                {
                    DataGridViewRow row = DGridViewSettings.Rows[i - pnlIndex.StartNumber];
                    row.HeaderCell.Value = NUMBERING + i;
                    row.Height = 20;
                }
            }

            // Mode (SM Only)
            rowOfModeSelect_ = -1;

            // Parse
            ParameterItem[] param = new ParameterItem[parameterCollection.Count];
            // Clones keep this grid's per-record values out of the shared parameter table.
            for (int i = 0; i < parameterCollection.Count; i++)
            {
                param[i] = parameterCollection[i].Clone();
            }

            // Set Captions
            for (int i = 0; i < param.Length; i++)
            {
                ParameterDefinition definition = param[i].definition;
                DataGridViewColumn column = DGridViewSettings.Columns[i];

                // Get width
                int width = 0;
                string caption = "";
                try
                {
                    // On MEM the definition name holds "caption,width", with an optional third
                    // field matched against error codes; "Name,80" gives caption Name and width
                    // 80. A name that cannot be split this way shows the not-ready message and
                    // returns with the grid only partly set up.
                    width = int.Parse(definition.name.Split(',')[1]);
                    caption = definition.name.Split(',')[0];                    
                }
                catch
                {
                    FsmText.ShowErrorMessage(FsmText.ERROR_SPLICER_NOT_READY);
                    return;    
                }

                // Custom display
                column.HeaderText = caption;
                column.Width = width;
                column.HeaderText = caption;
                column.SortMode = DataGridViewColumnSortMode.NotSortable;

                // Fill Err column
                if (definition.identifier == "ERR")
                {
                    // Every extra column past the parameters belongs to ERR and takes its width.
                    for (int j = param.Length; j < DGridViewSettings.ColumnCount; j++)
                    {
                        column = DGridViewSettings.Columns[j];
                        column.Width = width;
                        column.SortMode = DataGridViewColumnSortMode.NotSortable;
                    }
                }

            }

            // Setting Value Cells
            for (int i = 0; i < pnlIndex.Count; i++)
            {
                // Split to parameter
                SetParamToValue(tmpDataStrings_[i], ref param);
                // SetParamToValue has cleared every value, filled those present in record i and
                // converted ERR codes to captions.
                for (int j = 0; j < param.Length; j++)
                {
                    ParameterDefinition definition = param[j].definition;

                    // Err
                    if (definition.identifier == "ERR")
                    {
                        // Lengthを合わせる
                        string currentErr = "";
                        // The ERR value is a comma-joined caption list, and caption k goes into
                        // column j + k. Columns past this record's count are hidden: two captions
                        // with errorCounts 3 fill two columns and hide the third.
                        if (param[j].value != null) { currentErr = param[j].value; }
                        string[] strArr = currentErr.Split(',');
                        for (int k = 0; k < errorCounts; k++)
                        {
                            if (k >= strArr.Length)
                            {
                                DataGridViewCell cell = DGridViewSettings[j + k, i];
                                SetCell(cell, false, false, false);
                                cell.Style.BackColor = i % 2 == 0 ? DCVisual.GridCell.COLOR_BACK_MEM_EVEN : DCVisual.GridCell.COLOR_BACK_MEM_ODD;
                            }
                            else
                            {
                                DataGridViewCell cell = DGridViewSettings[j + k, i];
                                bool visible = definition.IsVisible(selectedMode);
                                bool editable = definition.IsEditable(selectedMode);
                                SetCell(cell, visible, editable, definition.IsNumeral(), strArr[k]);
                                cell.Style.ForeColor = DCVisual.GridCell.COLOR_FORE_ENABLE;
                                cell.Style.BackColor = i % 2 == 0 ? DCVisual.GridCell.COLOR_BACK_MEM_EVEN : DCVisual.GridCell.COLOR_BACK_MEM_ODD;
                            }
                        }
                        // Cells of parameters named by this record's errors are then colored by
                        // SetErrorForeColor.
                        SetErrorForeColor(strArr, DGridViewSettings.Rows[i], param);
                    }
                    // DATE
                    else if (definition.identifier == "DATE")
                    {
                        DataGridViewCell cell = DGridViewSettings[j, i];
                        bool visible = definition.IsVisible(selectedMode);
                        bool editable = definition.IsEditable(selectedMode);
                        string str = param[j].value;
                        // A 14-character date "YYYYMMDDhhmmss" is shown as "YYYY.MM.DD hh:mm".
                        // Four inserts add the punctuation and Substring(0, 16) cuts off the
                        // seconds; any other length shows empty.
                        if (str.Length == 14)
                        {
                            str = str.Insert(4, ".");
                            str = str.Insert(7, ".");
                            str = str.Insert(10, " ");
                            str = str.Insert(13, ":");
                            str = str.Substring(0, 16);
                            try
                            {
                                DateTime dt;
                                DateTime.TryParse(str, out dt);
                            }
                            catch
                            {
                                str = "";
                            }
                        }
                        else
                        {
                            str = "";
                        }
                        SetCell(cell, visible, editable, definition.IsNumeral(), str);
                        cell.Style.ForeColor = DCVisual.GridCell.COLOR_FORE_ENABLE;
                        cell.Style.BackColor = i % 2 == 0 ? DCVisual.GridCell.COLOR_BACK_MEM_EVEN : DCVisual.GridCell.COLOR_BACK_MEM_ODD;
                    }
                    // Value
                    else
                    {
                        DataGridViewCell cell = DGridViewSettings[j, i];
                        string str = "";
                        if (param[j].value != null) { str = param[j].value; }
                        // A defined unit is appended after a space, before the periods are swapped
                        // for the local decimal separator.
                        if (definition.unit != null && definition.unit != "")
                        {
                            str += " " + definition.unit;
                        }
                        bool visible = definition.IsVisible(selectedMode);
                        bool editable = definition.IsEditable(selectedMode);

                        // ピリオドを小数点記号に変換
                        str = str.Replace(".", dec);

                        SetCell(cell, visible, editable, definition.IsNumeral(), str);
                        cell.Style.ForeColor = DCVisual.GridCell.COLOR_FORE_ENABLE;
                        cell.Style.BackColor = i % 2 == 0 ? DCVisual.GridCell.COLOR_BACK_MEM_EVEN : DCVisual.GridCell.COLOR_BACK_MEM_ODD;
                    }
                }
                Invoke(progressUpdate, (int)(100.0 * i / pnlIndex.Count));
            }

        }//SetDataGridMem

        /// <summary>
        /// メモリ関数多心対応
        /// </summary>
        /// <param name="modelName"></param>
        public void SetDateGridMemForMass(string modelName)
        {
            // Uses the same decimal separator derivation as SetDataGridMem.
            string dec = 1.1.ToString().Replace("1", "");

            // Copy to buffer
            MemoryBuffer = new string[tmpDataStrings_.Length];
            for (int i = 0; i < tmpDataStrings_.Length; i++) { MemoryBuffer[i] = tmpDataStrings_[i]; }

            // Main Loop
            Invoke(progressUpdate, 0);

            // Set Parameter
            DGridViewSettings.RowHeadersVisible = true;
            DGridViewSettings.ColumnHeadersVisible = true;
            DGridViewSettings.EditMode = DataGridViewEditMode.EditOnF2;
            DGridViewSettings.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.AutoSizeToDisplayedHeaders;
            DGridViewSettings.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            DGridViewSettings.GridColor = DCVisual.GridCell.COLOR_BORDER;
            DownCell.ResetPosition();

            // Setting Cells
            DGridViewSettings.DefaultCellStyle.Font = DCVisual.GridCell.FONT_CELL;
            DGridViewSettings.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
            DGridViewSettings.ColumnHeadersDefaultCellStyle.Font = DCVisual.GridCell.FONT_CELL;
            DGridViewSettings.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
            DGridViewSettings.RowHeadersDefaultCellStyle.Font = DCVisual.GridCell.FONT_TITLE_CELL_FOR_MEM;
            DGridViewSettings.RowHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft;

            // Parse
            ParameterItem[] param = new ParameterItem[13];//ERR数だけ増えるので再計算が必要。
            // One DataForMassSplicer per record, holding the record-wide info and a list of fibers
            // with their values and errors.
            DataForMassSplicer[] massData = new DataForMassSplicer[pnlIndex.Count];

            // Columns 0-4 are the first five parameters (record-wide) and column 5 is a
            // fiber-number column added here. Columns 6-11 are parameters 5-10 (one value per
            // fiber), and column 12 is parameter 11 (ERR), widened by extra columns.
            for (int i = 0; i < 5; i++)
            {
                param[i] = parameterCollection[i].Clone();
            }
            // This definition is not in the parameter table. Its cells get the fiber numbers 1, 2,
            // 3... that SetParamToValueForMass writes.
            param[5] = new ParameterItem(new ParameterDefinition("FIBERNO|Fiber No.,100|心線番号,100|STR"));
            for (int i = 1; i < 7; i++)
            {
                param[5 + i] = parameterCollection[4 + i].Clone();
            }
            param[12] = parameterCollection[11].Clone();
            // Records are parsed before the grid is sized, because the column and row counts
            // depend on the error and fiber counts.
            for (int i = 0; i < massData.Length; i++) 
            {
                SetParamToValueForMass(tmpDataStrings_[i], param, ref massData[i]);
            }
            
            //Setting No Cells
            int maxErrCount = -1;
            // Finds the largest error count over all fibers of all records. ColumnCount is 12 +
            // that, so a maximum of 3 gives 15 columns with ERR in 12-14.
            for(int i = 0; i < massData.Length; i++){
                for(int j = 0; j < massData[i].No.Length; j++){
                    if(maxErrCount< massData[i].No[j].Err.Length){
                        maxErrCount = massData[i].No[j].Err.Length;
                    }
                }
            }
            DGridViewSettings.ColumnCount = 12 + maxErrCount;

            int rowCount = 0;
            // One row per fiber, summed over records: records with 4 and 2 fibers give 6 rows.
            for (int i = 0; i < massData.Length; i++) { rowCount += massData[i].No.Length; }
            DGridViewSettings.RowCount = rowCount;

            // For corner top-left cell
            DGridViewSettings.TopLeftHeaderCell.Value = FsmText.MESSAGE_MEMORY_NO;
            DGridViewSettings.TopLeftHeaderCell.Style.Font = DCVisual.GridCell.FONT_TITLE_CELL_FOR_MEM;
            DGridViewSettings.TopLeftHeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter;

            //全数ループ
            int rowRecord = 0;//座標の記録
            if (pnlIndex.EndNumber > 0)
            {
                for (int i = pnlIndex.StartNumber; i <= pnlIndex.EndNumber; i++)
                {
                    // Only the first fiber row of a record gets a "No.n" header. rowRecord adds
                    // each record's extra fibers, so 4 then 2 fibers put headers on rows 0 and 4.
                    DataGridViewRow row = DGridViewSettings.Rows[i - pnlIndex.StartNumber + rowRecord];
                    rowRecord += massData[i - pnlIndex.StartNumber].No.Length - 1;
                    row.HeaderCell.Value = NUMBERING + i;
                    row.Height = 20;
                }
            }
            // 記録
            rowOfModeSelect_ = -1;

            //項目のラベルと幅を設定
            for (int i = 0; i < param.Length; i++)
            {
                ParameterDefinition definition = param[i].definition;
                DataGridViewColumn column = DGridViewSettings.Columns[i];
                
                // Uses the same "caption,width" name format as SetDataGridMem, parsed here without
                // a catch.
                int width = int.Parse(definition.name.Split(',')[1]);
                string caption = definition.name.Split(',')[0];

                column.HeaderText = caption;
                column.Width = width;
                column.SortMode = DataGridViewColumnSortMode.NotSortable;

                if (definition.identifier == "ERR")
                {
                    //余りの枠をここで処理する
                    for (int j = param.Length; j < DGridViewSettings.ColumnCount; j++)
                    {
                        column = DGridViewSettings.Columns[j];
                        column.Width = width;
                        column.SortMode = DataGridViewColumnSortMode.NotSortable;
                    }
                }

            }

            //値の設定
            rowRecord = 0;
            // Record i covers rows rowRecord to rowRecord + fibers - 1.
            for (int i = 0; i < pnlIndex.Count; i++)
            {
                for (int j = 0; j < massData[i].No.Length; j++)
                {
                    // Record-wide values are shown on the record's first fiber row; the other rows
                    // of the record hide those columns.
                    if (j == 0)
                    {
                        for (int k = 0; k < 5; k++)
                        {
                            ParameterDefinition definition = param[k].definition;
                            DataGridViewCell cell = DGridViewSettings[k, rowRecord + j];
                            string str = massData[i].Info[k];
                            if (definition.identifier == "DATE")
                            {
                                if (str.Length == 14)
                                {
                                    str = str.Insert(4, ".");
                                    str = str.Insert(7, ".");
                                    str = str.Insert(10, " ");
                                    str = str.Insert(13, ":");
                                    str = str.Substring(0, 16);
                                    try
                                    {
                                        DateTime dt;
                                        // After the punctuation is inserted, the text is parsed as
                                        // a DateTime and written back as "yyyy.MM.dd HH:mm". If
                                        // parsing fails, the punctuated text stays.
                                        if (DateTime.TryParse(str, out dt))
                                        {
                                            str = dt.ToString("yyyy.MM.dd HH:mm");
                                        }
                                    }
                                    catch
                                    {
                                        str = "";
                                    }
                                }
                                else
                                {
                                    str = "";
                                }
                            }
                            
                            if (definition.unit != null && definition.unit != "") { str += " " + definition.unit; }
                            SetCell(cell, true, false,false, str);
                            cell.Style.ForeColor = DCVisual.GridCell.COLOR_FORE_ENABLE;
                            cell.Style.BackColor = i % 2 == 0 ? DCVisual.GridCell.COLOR_BACK_MEM_EVEN : DCVisual.GridCell.COLOR_BACK_MEM_ODD;
                        }
                    }
                    else
                    {
                        for (int k = 0; k < 5; k++)
                        {
                            DataGridViewCell cell = DGridViewSettings[k, rowRecord + j];
                            SetCell(cell, false, false, false);
                            cell.Style.BackColor = i % 2 == 0 ? DCVisual.GridCell.COLOR_BACK_MEM_EVEN : DCVisual.GridCell.COLOR_BACK_MEM_ODD;
                        }
                    }
                }
                for (int j = 0; j < massData[i].No.Length; j++)
                {
                    // Per-fiber columns: Data[0] is the fiber number and Data[1..6] are the values
                    // of parameters 5-10, with the decimal separator localised.
                    for (int k = 0; k < 7; k++)
                    {
                        ParameterDefinition definition = param[5 + k].definition;
                        DataGridViewCell cell = DGridViewSettings[5 + k, rowRecord + j];
                        string str = massData[i].No[j].Data[k];
                        str = str.Replace(".", dec);
                        if (definition.unit != null && definition.unit != "") { str += " " + definition.unit; }

                        SetCell(cell, true, false, false, str);
                        cell.Style.ForeColor = DCVisual.GridCell.COLOR_FORE_ENABLE;
                        cell.Style.BackColor = i % 2 == 0 ? DCVisual.GridCell.COLOR_BACK_MEM_EVEN : DCVisual.GridCell.COLOR_BACK_MEM_ODD;
                    }
                }

                for (int j = 0; j < massData[i].No.Length; j++)
                {
                    // Err
                    for (int k = 12; k < DGridViewSettings.ColumnCount; k++)
                    {
                        // Error k of a fiber goes into column 12 + k; columns past this fiber's
                        // own count are hidden.
                        if (k - 12 < massData[i].No[j].Err.Length)
                        {
                            ParameterDefinition definition = param[12].definition;
                            DataGridViewCell cell = DGridViewSettings[k, rowRecord + j];
                            string str = massData[i].No[j].Err[k - 12];

                            if (definition.unit != null && definition.unit != "") { str += " " + definition.unit; }

                            SetCell(cell, true, false, false, str);
                            cell.Style.ForeColor = DCVisual.GridCell.COLOR_FORE_ENABLE;
                            cell.Style.BackColor = i % 2 == 0 ? DCVisual.GridCell.COLOR_BACK_MEM_EVEN : DCVisual.GridCell.COLOR_BACK_MEM_ODD;
                        }
                        else
                        {
                            DataGridViewCell cell = DGridViewSettings[k, rowRecord + j];
                            SetCell(cell, false, false, false);
                            cell.Style.BackColor = i % 2 == 0 ? DCVisual.GridCell.COLOR_BACK_MEM_EVEN : DCVisual.GridCell.COLOR_BACK_MEM_ODD;
                        }
                    }
                    // Highlighting is per fiber row, using that fiber's error captions.
                    SetErrorForeColor(massData[i].No[j].Err, DGridViewSettings.Rows[rowRecord + j], param);
                }
                rowRecord += massData[i].No.Length;
                Invoke(progressUpdate, (int)(100.0 * i / pnlIndex.Count));
            }

        }//SetDateGridMemForMass

        /// <summary>
        /// 考慮して最大数を出す。
        /// </summary>
        /// <param name="strArray"></param>
        /// <returns></returns>
        private int GetErrorCount(string[] strArray)
        {
            // Returns the largest number of "-"-separated codes in any ERR field of any record;
            // "ERR=3-7-12" counts 3. Records without ERR add nothing, so no ERR at all gives 0.
            // The field name is compared case-insensitively.
            int errorCount = 0;
            for (int k = 0; k < strArray.Length; k++)
            {
                string recordString = strArray[k];
                foreach (string str in recordString.Split('|'))
                {
                    if (str.IndexOf('=') >= 0)
                    {
                        string[] arr = str.Split('=');
                        string head = arr[0].Trim();
                        string val = arr[1].Trim();
                        if ("ERR" == head.ToUpper())
                        {
                            int num = val.Split('-').Length;
                            if (errorCount < num) { errorCount = num; }
                        }
                    }
                }
            }

            return errorCount;
        }

        /// <summary>
        /// エラー情報のハイライトを設定
        /// </summary>
        /// <param name="errArray"></param>
        private void SetErrorForeColor(string[] errArray, DataGridViewRow row, ParameterItem[] param)
        {
            // writeParam collects the captions as "a,b," and stays null for an empty array.
            string writeParam=null;
            for (int k = 0; k < errArray.Length; k++)
            {
                writeParam += errArray[k] + ",";
            }
            ParameterItem parameter = null;
            for (int i = 0; i < param.Length; i++)
            {
                if (param[i].definition.identifier == "ERR")
                {
                    parameter = param[i].Clone();
                    break;
                }
            }
            // A fiber without error entries has nothing to highlight.
            if (parameter == null || writeParam == null)
            {
                return;
            }
            // The trailing comma is dropped ("a,b," becomes "a,b"). InverseErr then turns the
            // captions back into codes joined by "-", which are split again here.
            parameter.value = writeParam.Substring(0, writeParam.Length - 1);
            errArray = InverseErr(parameter).Split('-');
            for (int k = 0; k < errArray.Length; k++)
            {
                for (int i = 0; i < param.Length; i++)
                {
                    string[] caption = param[i].definition.name.Split(',');
                    // A parameter whose name has a third comma field is matched to that code. A
                    // match colors that column of this row, since param index equals column index
                    // in both MEM layouts.
                    if (caption.Length >= 3)
                    {
                        if (errArray[k]==caption[2])
                        {
                            row.Cells[i].Style.ForeColor = DCVisual.GridCell.COLOR_FORE_MEM_ERR;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// 受信したデータをパースしParameterItem[]に値を入れる
        /// </summary>
        /// <param name="str"></param>
        /// <param name="param"></param>
        private void SetParamToValue(string str, ref ParameterItem[] param)
        {
            // Every value is cleared first, so a field missing from this record shows empty rather
            // than the previous record's value.
            for (int i = 0; i < param.Length; i++) { param[i].value = null; }
            foreach (string field in str.Split('|'))
            {
                if (field.IndexOf('=') >= 0)
                {
                    string[] heads = field.Split('=');
                    string head = heads[0].Trim();
                    string val = heads[1].Trim();
                    // Only the first "=" splits: "A=x=y" gives head "A" and value "x=y".
                    if (heads.Length > 2)
                    {
                        for (int i = 2; i < heads.Length; i++)
                        {
                            val += "=" + heads[i];
                        }
                    }
                    for (int j = 0; j < param.Length; j++)
                    {
                        // The head is compared upper-cased with each identifier, and the first
                        // match takes the value.
                        if (param[j].definition.identifier == head.ToUpper())
                        {
                            param[j].value = val;
                            if (param[j].definition.identifier == "ERR")
                            {
                                param[j].value = ConvertErr(param[j]);
                            }
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// データを多心対応させてパースする。
        /// </summary>
        /// <param name="str"></param>
        /// <param name="param"></param>
        /// <param name="data"></param>
        private void SetParamToValueForMass(string str, ParameterItem[] param, ref DataForMassSplicer data)
        {
            // A fresh DataForMassSplicer is created on every call, so each record starts with no
            // fibers.
            data = new DataForMassSplicer();

            foreach (string field in str.Split('|'))
            {
                if (field.IndexOf('=') >= 0)
                {
                    string[] heads = field.Split('=');
                    string head = heads[0].Trim();
                    string val = heads[1].Trim();
                    if (heads.Length > 2)
                    {
                        for (int i = 2; i < heads.Length; i++)
                        {
                            val += "=" + heads[i];
                        }
                    }

                    // Comma-separated values hold one entry per fiber: "x,y" for two fibers.
                    string[] values = val.Split(',');

                    bool match = false;

                    // The first five parameters are record-wide and keep the whole value.
                    for (int i = 0; i < 5; i++)
                    {
                        if (param[i].definition.identifier == head.ToUpper())
                        {
                            data.Info[i] = val;
                            match = true;
                            break;
                        }
                    }
                    if (!match)
                    {
                        for (int i = 1; i < 7; i++)
                        {
                            if (param[5 + i].definition.identifier == head.ToUpper())
                            {
                                // The first per-fiber or ERR field fixes the fiber count from its
                                // number of values and numbers the fibers 1, 2, 3.... Data[i] then
                                // takes value k for fiber k.
                                if (data.No.Length == 0)
                                {
                                    data.SetNo(values.Length);
                                    for (int k = 0; k < values.Length; k++)
                                    {
                                        data.No[k].Data[0] = (k + 1).ToString();//心線番号を入力
                                    }
                                }
                                for (int k = 0; k < values.Length; k++)
                                {
                                    data.No[k].Data[i] = values[k];
                                }
                                match = true;
                                break;
                            }
                        }
                        if (!match)
                        {
                            // ERR holds one entry per fiber. Each entry's "-"-joined codes are
                            // turned into captions by ConvertErr and appended to that fiber's
                            // error list: "1-2,3" gives fiber 1 two errors and fiber 2 one.
                            if ("ERR" == head.ToUpper())
                            {
                                if (data.No.Length == 0)
                                {
                                    data.SetNo(values.Length);
                                    for (int k = 0; k < values.Length; k++)
                                    {
                                        data.No[k].Data[0] = (k + 1).ToString();//心線番号を入力
                                    }
                                }
                                for (int i = 0; i < values.Length; i++)
                                {
                                    ParameterItem tmpParam = param[12].Clone();
                                    tmpParam.value = values[i];

                                    string[] newValues = ConvertErr(tmpParam).Split(',');

                                    for (int k =0; k<newValues.Length;k++)
                                    {
                                        data.AddError(i);
                                        data.No[i].Err[data.No[i].ErrCount - 1] = newValues[k];
                                    }
                                }
                                match = true;
                                break;
                            }
                        }
                    }
                }
            }
        }

        private string ConvertErr(ParameterItem item)
        {
            // Splits the value at "-", asks the definition for the caption of each code in
            // MODE_DEFAULT, and joins them with commas; codes "1-2" give "caption1,caption2".
            // Returns null when the definition returns null.
            string returnValue = null;
            string[] CaptionArray =  item.definition.ReceiveDataToStr(item.value.Split('-'), "MODE_DEFAULT");
            if (CaptionArray == null)
            {
                return null;
            }
            for (int i = 0; i < CaptionArray.Length; i++)
            {
                returnValue += CaptionArray[i] + ",";
            }
            return returnValue.Substring(0, returnValue.Length - 1);
        }

        private string InverseErr(ParameterItem item)
        {
            string returnValue = null;
            // Reverses ConvertErr: comma-separated captions become "-"-joined codes, or null when
            // the definition returns null.
            string[] codeArray = item.definition.StrToReceiveData(item.value.Split(','), "MODE_DEFAULT");
            if (codeArray == null)
            {
                return null;
            }
            for (int i = 0; i < codeArray.Length; i++)
            {
                returnValue += codeArray[i] + "-";
            }
            return returnValue.Substring(0, returnValue.Length-1);
        }

        /// <summary>
        /// セルの属性を設定
        /// </summary>
        /// <param name="cell"></param>
        /// <param name="visible"></param>
        /// <param name="editable"></param>
        /// <param name="readOnly"></param>
        /// <param name="value"></param>
        private void SetCell(DataGridViewCell cell, bool visible, bool editable, bool readOnly, string value = null)
        {
            // A null value leaves the cell's text alone, so callers can restyle a cell without
            // rewriting it.
            if (value != null) { cell.Value = value; }
            if (visible)
            {
                if (editable)
                {
                    // For an editable cell, readOnly decides whether typing is allowed. Callers
                    // pass IsNumeral, so numeric cells are read-only here and are changed through
                    // the FormSliderInput dialog in DGridViewSettings_MouseUp.
                    cell.ReadOnly = readOnly;
                    cell.Style.BackColor = DCVisual.GridCell.COLOR_BACK_ENABLE;
                    cell.Style.ForeColor = DCVisual.GridCell.COLOR_FORE_ENABLE;
                }
                else
                {
                    cell.ReadOnly = true;
                    cell.Style.BackColor = DCVisual.GridCell.COLOR_BACK_ENABLE;
                    cell.Style.ForeColor = DCVisual.GridCell.COLOR_FORE_DISABLE;
                }
                // Selected visible cells swap the enabled fore and back colors.
                cell.Style.SelectionBackColor = DCVisual.GridCell.COLOR_FORE_ENABLE;
                cell.Style.SelectionForeColor = DCVisual.GridCell.COLOR_BACK_ENABLE;
            }
            else
            {
                // Hidden cells use the disabled background for every color, so their text cannot
                // be read.
                cell.ReadOnly = true;
                cell.Style.BackColor = DCVisual.GridCell.COLOR_BACK_DISABLE;
                cell.Style.ForeColor = DCVisual.GridCell.COLOR_BACK_DISABLE;
                cell.Style.SelectionBackColor = DCVisual.GridCell.COLOR_BACK_DISABLE;
                cell.Style.SelectionForeColor = DCVisual.GridCell.COLOR_BACK_DISABLE;
            }
        }

        /// <summary>
        /// パース用関数
        /// </summary>
        /// <param name="allStr"></param>
        /// <param name="names"></param>
        /// <returns></returns>
        private static string[] SearchString(string allStr, string[] names)
        {
            string[] heads;
            // Values are returned in the order of names. Each field that matches a name counts
            // once, and the result is null unless the count equals names.Length.
            string[] retStrings = new string[names.Length];
            int counter = 0;
            foreach (string str in allStr.Split('|'))
            {
                // CAPTION
                heads = str.Split('=');

                // CHECK
                for (int i = 0; i < names.Length; i++)
                {
                    // Add value
                    if (names[i] == heads[0]) { retStrings[i] = heads[1]; counter++; break; }
                }
            }
            if (names.Length != counter) { return null; }
            return retStrings;
        }
        #endregion

        #region Property
        /// <summary>
        /// 親のPanelの修得
        /// </summary>
        public Panel mainPanel
        {
            get { return pnlMain; }
        }

        /// <summary>
        /// 親のTabPageをセットするプロパティ
        /// </summary>
        public System.Windows.Forms.TabPage tabPage { set { tabPage_ = value; } }

        /// <summary>
        /// 識別用文字列の修得(MEM,SPL,HEAT,UTY)
        /// </summary>
        private string identifier
        {
            get { return identifier_; }
        }

        /// <summary>
        /// 本体モデル名の修得
        /// </summary>
        public string modelName
        {
            get { return modelName_; }
        }

        public bool IsMassSplicer()
        {
            // Only 41R uses the per-fiber memory layout built by SetDateGridMemForMass.
            return modelName_ == "41R";
        }

        /// <summary>
        /// パラメータ群の修得
        /// </summary>
        private ParameterCollection parameterCollection
        {
            get
            {
                // The table follows modelName_: 31S, 31R and 41S have their own, and every other
                // value, null included, falls to the 41R table. The tab identifier picks the
                // collection inside it.
                if (modelName_ == "31S")
                {
                    return (ParameterCollection)FsmParam.parametersTable31S[identifier];
                }
                else if (modelName_ == "31R")
                {
                    return (ParameterCollection)FsmParam.parametersTable31R[identifier];
                }
                else if (modelName_ == "41S")
                {
                    return (ParameterCollection)FsmParam.parametersTable41S[identifier];
                }
                else
                {
                    return (ParameterCollection)FsmParam.parametersTable41R[identifier];
                }
            }
        }

        /// <summary>
        /// データ内容の有無の修得
        /// </summary>
        public bool DataCompleted
        {
            get
            {
                // True once the grid has at least one row and one column. It decides whether the
                // buttons are enabled after a transfer.
                return DGridViewSettings.ColumnCount > 0 && DGridViewSettings.RowCount > 0;
            }
        }

        /// <summary>
        /// スリーブタイプ候補の修得
        /// </summary>
        private string[] SLEEVE_LIST
        {
            get
            {
                // Order matters, because ComboBox_DropDownClosed turns the sleeve list's
                // SelectedIndex into a value from this array. 31S and 41S have ten entries, other
                // models eight.
                if (modelName_ == "31S" || modelName_ == "41S")
                {
                    return new string[] { "BLANK", "60MM", "40MMS", "40MMR", "15MMB", "20MMC", "60MMD", "FUSE2/3_STFC", "FUSE900", "FUSE2/3_SCLC" };
                }
                else
                {
                    return new string[] { "BLANK", "60MM", "40MMS", "40MMR", "60MMD", "FUSE2/3_STFC", "FUSE900", "FUSE2/3_SCLC" };
                }
            }
        }

        /// <summary>
        /// メモリ関数フラグの修得
        /// </summary>
        private bool IsMemoryData { get { return identifier == "MEM"; } }

        /// <summary>
        /// ダウンロード完了のコールバック
        /// </summary>
        /// <param name="finishFlag"></param>
        private void OnDownloadCompleated(bool finishFlag)
        {
            if (isParent_ && DownloadCompleated != null)
            {
                DownloadCompleated(finishFlag);
            }
        }

        /// <summary>
        /// アップロード完了のコールバック
        /// </summary>
        /// <param name="finishFlag"></param>
        private void OnUploadCompleated(bool finishFlag)
        {
            if (isParent_ && UploadCompleated != null)
            {
                UploadCompleated(finishFlag);
            }
        }
        #endregion

        #region Event Handring
        /// <summary>
        /// 親モードの解除
        /// </summary>
        /// <returns></returns>
        public void ResetParentMode() { isParent_ = false; }

        /// <summary>
        /// Event_on_Attached
        /// </summary>
        /// <returns></returns>
        public void Attached(bool sw) { }

        /// <summary>
        /// インデックス設定
        /// </summary>
        public void SetIndexRange(bool enable, int minStartNum, int maxEndNum)
        {
            // Shows or hides the panel and sets its allowed range; the MEM range is set later from
            // the unit's memory count.
            pnlIndex.Visible = enable;
            pnlIndex.Initialize(minStartNum, maxEndNum);
        }
        #endregion

        /// <summary>
        /// Positions and sizes set here are replaced by TabPageParameter_Resize, which the
        /// constructor calls at its end.
        /// </summary>
        private void InitializeComponent()
        {
            this.DGridViewSettings = new System.Windows.Forms.DataGridView();
            this.pnlMain = new System.Windows.Forms.Panel();
            this.pnlMain.SuspendLayout();
            this.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.DGridViewSettings)).BeginInit();
            // 
            // DGridViewSettings
            // 
            this.DGridViewSettings.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.DGridViewSettings.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.DGridViewSettings.Location = new System.Drawing.Point(12, 56);
            this.DGridViewSettings.Name = "DGridViewSettings";
            this.DGridViewSettings.RowTemplate.Height = 21;
            this.DGridViewSettings.ShowEditingIcon = false;
            this.DGridViewSettings.Size = new System.Drawing.Size(738, 232);
            this.DGridViewSettings.TabIndex = 4;
            // 
            // pnlMain
            // 
            this.pnlMain.Controls.Add(this.DGridViewSettings);
            this.pnlMain.Location = new System.Drawing.Point(12, 12);
            this.pnlMain.Name = "panelMain";
            this.pnlMain.Size = new System.Drawing.Size(760, 321);
            this.pnlMain.TabIndex = 8;
            // 
            // TabPageParameter
            // 
            this.Controls.Add(this.pnlMain);
            ((System.ComponentModel.ISupportInitialize)(this.DGridViewSettings)).EndInit();
            this.pnlMain.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        public TabPageParameter(string title, string ID, object parent)
        {
            // Initialize
            InitializeComponent();

            // Set Variables
            parent_ = parent;
            Text = title;
            // identifier_ must be set before the switch below, because identifier, IsMemoryData
            // and parameterCollection read it.
            identifier_ = ID;

            // Create IndexPanel
            pnlIndex = new IndexPanel(0, 0);
            // Ranges per tab: SPL 1..100 and HEAT 1..30 with the panel shown. MEM and UTY hide it,
            // UTY with its single record 1.
            switch (identifier)
            {
                case "MEM":
                    SetIndexRange(false, 0, 0);
                    break;
                case "SPL":
                    SetIndexRange(true, 1, 100);
                    break;
                case "HEAT":
                    SetIndexRange(true, 1, 30);
                    break;
                case "UTY":
                    SetIndexRange(false, 1, 1);
                    break;
                default:
                    break;
            }
            Controls.Add(pnlIndex);
            pnlIndex.Location = DCVisual.IndexPanel.PANEL_LOCATION;
            pnlIndex.Size = DCVisual.IndexPanel.PANEL_SIZE;
            pnlIndex.BringToFront();

            // Create ButtonPanel
            pnlButtons = new ButtonPanel(new bool[] { !IsMemoryData, true, IsMemoryData, IsMemoryData, IsMemoryData });
            if (IsMemoryData) { pnlButtons.ChangeLabel(new string[] { "", FsmText.BUTTON_DOWNLOAD_ALL_MEMORY, "", "", "" }); }
            pnlButtons.buttonWidth = IsMemoryData ? 180 : 100;
            Controls.Add(pnlButtons);
            pnlButtons.AddEventHandler(new EventHandler[] { btnUpload_Click, btnDownload_Click, btnLoad_Click, btnSave_Click, btnExcel_Click });
            pnlButtons.Location = new System.Drawing.Point(pnlIndex.Right, pnlIndex.Top);
            pnlButtons.Size = new System.Drawing.Size(600, 36);
            pnlButtons.BringToFront();

            // Set parameter
            DGridViewSettings.AllowUserToAddRows = false;
            DGridViewSettings.AllowUserToDeleteRows = false;
            DGridViewSettings.AllowUserToResizeRows = false;
            DGridViewSettings.AllowUserToResizeColumns = false;
            // Its own binding context: one made later, for the first list cell's items, would rebind
            // the grid and move the current cell away from the cell being edited
            DGridViewSettings.BindingContext = new BindingContext();
            SetBackgroundWorker();

            // set Events
            this.Resize += new System.EventHandler(this.TabPageParameter_Resize);

            // Handing ComboBox
            DGridViewSettings.MouseDown += new System.Windows.Forms.MouseEventHandler(this.DGridViewSettings_MouseDown);
            DGridViewSettings.MouseUp += new System.Windows.Forms.MouseEventHandler(DGridViewSettings_MouseUp);
            DGridViewSettings.CellEnter += new DataGridViewCellEventHandler(DGridViewSettings_CellEnter);
            DGridViewSettings.CellValidating += new DataGridViewCellValidatingEventHandler(DGridViewSettings_CellValidating);
            DGridViewSettings.EditingControlShowing += new DataGridViewEditingControlShowingEventHandler(DGridViewSettings_EditingControlShowing);

            // Handing USB detach
            FsmUSBComm.AttachUsbOnNormalMode += new DelUsbAttach(EnableItemsOnAttach);
            FsmUSBComm.transferUSB += new DelUsbTransfer(DisableItemsOnTransfer);

            // Progress bar
            progressStart += new DelStartProgress(((IProgressBar)(parent)).ProgressBarStart);
            progressUpdate += new DelReportProgress(((IProgressBar)(parent)).ProgressBarUpdate);
            progressEnd += new DelEndProgress(((IProgressBar)(parent)).ProgressBarEnd);

            // Clear
            DownCell.SetPosition(-1, -1);

            // Force layout
            TabPageParameter_Resize(null, null);
        }

        /// <summary>
        /// DataGridView CellEnter Event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void DGridViewSettings_CellEnter(object sender, DataGridViewCellEventArgs e)
        {
            // Get current index
            int j = e.ColumnIndex;        /* Column No.  */
            int k = e.RowIndex;         /* Row No.     */

            // Save value
            if (DGridViewSettings[j, k].Value != null)
            {
                // Keeps the entered cell's text for DGridViewSettings_CellValidating to restore. A
                // null value leaves the previous text in preValue_.
                preValue_ = DGridViewSettings[j, k].Value.ToString();
            }
        }

        /// <summary>
        /// Text maxlength by identifier
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void DGridViewSettings_CellValidating(object sender, DataGridViewCellValidatingEventArgs e)
        {
            // Exit
            if (IsMemoryData || isValidating_) { return; }

            // Get current index
            int row = e.RowIndex;                   /* Row No.  */
            int col = e.ColumnIndex;                /* Column No.     */

            // Get current value
            ParameterDefinition definition = parameterCollection[row].definition;

            // finish EDIT mode
            isValidating_ = true;
            // The flag is held only around EndEdit, so the nested validation returns at once and
            // later edits are validated again.
            DGridViewSettings.EndEdit();
            isValidating_ = false;

            // Get current index
            if (DGridViewSettings[col, row].Value == null) { return; }
            // The committed cell value is checked, not e.FormattedValue.
            string str = (string)DGridViewSettings[col, row].Value;

            // Set Max Char
            int maxChar = 0;
            // Length limits by identifier: MODETITLE1 gets 11 on SPL and 7 on HEAT, the other
            // titles and SPLICEMEMORYCOMMENT 15, PASSWORD 9, and all others none. A 16-character
            // comment is refused and the old text restored.
            switch (definition.identifier)
            {
                case "MODETITLE1":
                    if (identifier == "SPL") { maxChar = 11; }
                    else if (identifier == "HEAT") { maxChar = 7; }
                    break;
                case "MODETITLE2":
                case "SPLICEMEMORYCOMMENT":
                case "OPENINGTITLE1":
                case "OPENINGTITLE2":
                    maxChar = 15;
                    break;
                case "PASSWORD":
                    maxChar = 9;
                    break;
                default:
                    break;
            }

            // Update
            if (maxChar > 0 && str.Length > maxChar)
            {
                FsmText.ShowErrorMessage(FsmText.ERROR_STRING_LENGTH(maxChar));
                DGridViewSettings[col, row].Value = preValue_;
                // the edit that called this handler would otherwise store the refused text again
                e.Cancel = true;
            }
        }

        /// <summary>
        /// TabPanel Resize Event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void TabPageParameter_Resize(object sender, EventArgs e)
        {
            // Panel
            pnlMain.Location = new System.Drawing.Point(0, 0);
            // The main panel fills the tab, the buttons sit at its bottom right, the index panel
            // sits to their left, and the grid fills the rest above the buttons.
            pnlMain.Size = Size;

            // Absolute
			pnlButtons.Width = IsMemoryData ? 800 : 210;
            // MEM buttons get 800 pixels and others 210. The buttons end 4 pixels left of the
            // grid's right edge and 4 above the panel's bottom.
            pnlButtons.Location = new System.Drawing.Point(DGridViewSettings.Right - pnlButtons.Width-4, pnlMain.Bottom - pnlButtons.Height-4);
            pnlIndex.Location = new System.Drawing.Point(pnlButtons.Left - pnlIndex.Width, pnlButtons.Top);
 
            // by parent size
            DGridViewSettings.Location = new System.Drawing.Point(0, 0);
            // The grid is two pixels narrower than the panel and leaves the button height plus 8
            // pixels below it.
            DGridViewSettings.Size = pnlMain.Size+new System.Drawing.Size(-2, -pnlButtons.Height-8);
        }

        #region Grid security
        public void ClearGrid()
        {
            // Removes all rows and columns and hides the headers, so DataCompleted is false until
            // a grid is built again.
            DGridViewSettings.Rows.Clear();
            DGridViewSettings.Columns.Clear();
            DGridViewSettings.RowHeadersVisible = false;
            DGridViewSettings.ColumnHeadersVisible = false;
            DownCell.ResetPosition();
        }
        #endregion

        #region Event Handling
        /// <summary>
        /// データの受信終了後
        /// </summary>
        /// <param name="isAttached"></param>
        private void EnableItemsOnAttach(bool isAttached)
        {
            // The controls are changed through Invoke so this runs on the tab's UI thread. The
            // index panel ends enabled only when isAttached is true.
            Invoke(new DelTouchControl(() =>
            {
                pnlButtons.EnableButtons(DataCompleted);
                pnlIndex.Enabled = true;
                pnlIndex.Enabled = isAttached;
            }));
        }

        /// <summary>
        /// 転送前後の操作不可
        /// </summary>
        /// <param name="isTransferring"></param>
        private void DisableItemsOnTransfer(bool isTransferring)
        {
            // Buttons are disabled during an FsmUSBComm transfer and afterwards enabled according
            // to DataCompleted.
            if (isTransferring)
            {
                pnlButtons.DisableButtons();
            }
            else
            {
                pnlButtons.EnableButtons(DataCompleted);
            }
            pnlIndex.Enabled = !isTransferring;
            pnlIndex.Enabled = !isTransferring;
        }

        /// <summary>
        /// データ転送開始
        /// </summary>
        /// <param name="isParent"></param>
        internal void ClickDownload(bool isParent = false)
        {
            // Parent-driven download: isParent_ makes preCheck use the full range and lets the
            // completion callback reach the parent. btnDownload_Click keeps the flag because
            // sender is null.
            isParent_ = isParent;
            btnDownload_Click(null, null);
        }


        /// <summary>
        /// 転送開始
        /// </summary>
        internal void ClickUpload(bool isParent = false)
        {
            // Touch control from other thread
            DelTouchControl del = null;
            isParent_ = isParent;
            // With no grid there is nothing to send, so the parent is told false, the value a
            // successful upload reports, and can go on.
            if (DataCompleted)
            {
                btnUpload_Click(null, null);
            }
            else
            {
                if (del == null)
                {
                    del = new DelTouchControl(() =>
                    {
                        UploadCompleated(false);
                    });
                }
                Invoke(del);
            }
        }

        /// <summary>
        /// ボタンの許可
        /// </summary>
        public void enableButtonsFromParent()
        {
            pnlButtons.EnableButtons(DataCompleted);
            pnlIndex.Enabled = true;
        }

        /// <summary>
        /// ボタンの不許可
        /// </summary>
        public void disableButtonsFromParent()
        {
            pnlButtons.DisableButtons();
            pnlIndex.Enabled = false;
        }

        /// <summary>
        /// 入力機能の許可
        /// </summary>
        /// <param name="enable"></param>
        private void enableInputItems(bool enable)
        {
            if (enable)
            {
                pnlButtons.EnableButtons(DataCompleted);
            }
            else
            {
                pnlButtons.DisableButtons();
            }
            pnlIndex.Enabled = enable;
            // Settings tabs also enable or disable the parent's buttons through
            // enableParentButtons, which has to be assigned before their first transfer.
            if (!IsMemoryData) { enableParentButtons(enable); }
        }

        /// <summary>
        /// 共通の前処理
        /// </summary>
        /// <param name="checkCount"></param>
        /// <param name="isAll"></param>
        /// <returns></returns>
        private bool preCheck(bool checkCount, bool isAll)
        {
            // Check
            if (!FsmUSBComm.isAttached) { FsmText.ShowErrorMessage(FsmText.ERROR_SPLICER_NOT_READY); return true; }

            // Check index
            if (isAll)
            {
                // in ItemTouch false
                pnlIndex.AllRange();
                // Returns true to stop the caller. A parent-driven run selects the panel's whole
                // range and skips the checks below.
                return false;
            }

            // Check class
            if (!pnlIndex.IsEnable) { return false; }

            // Check No!
            if (pnlIndex.formatError) { FsmText.ShowErrorMessage(FsmText.ERROR_NOT_NUMERIC); return true; }
            // Number errors stop the run; a range error shows the allowed MinStartNumber -
            // MaxEndNumber range.
            if (pnlIndex.rangeError) { FsmText.ShowErrorMessage("Selected No : " + pnlIndex.MinStartNumber + " - " + pnlIndex.MaxEndNumber); return true; }

            // Check grid
            if (checkCount) {
                // Only the upload passes checkCount, since it needs grid cells to read.
                if (DGridViewSettings.RowCount == 0 || DGridViewSettings.ColumnCount == 0)
                {
                    FsmText.ShowErrorMessage(FsmText.ERROR_NO_DATA); return true;
                }
            }
            return false;
        }

        /// <summary>
        /// データ受信処理
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnDownload_Click(object sender, EventArgs e)
        {
            // Parent Mode
            if (sender != null) { isParent_ = false; }

            // Match FSM description
            // The model is checked through FsmParam.Is31S; a false result stops the download.
            if(!FsmParam.Is31S())
            {
                // A false FsmParam.Is31S result reports failure to the parent before any model
                // data is copied.
                FsmText.ShowErrorMessage(FsmText.ERROR_DIFFERENT_MODEL);
                OnDownloadCompleated(true);
                return;
            }
            // The unit's model becomes this tab's model, which picks the parameter table. Settings
            // tabs also pass the model, locale, serial and firmware version to the parent form.
            modelName_ = FsmParam.modelName;
            if(!IsMemoryData){
                ((TabFormParameter)parent_).SetModel(FsmParam.modelName);
                ((TabFormParameter)parent_).SetLocale(FsmParam.locale);
                ((TabFormParameter)parent_).SetSerial(FsmParam.serialNum);
                ((TabFormParameter)parent_).SetFirmver(FsmParam.firmVersion);
            }

            // Check model name
            if (modelName_ == null || modelName_ == "") { OnDownloadCompleated(true); return; }

            // Get Memory count first
            if (IsMemoryData)
            {
                // MEM first asks for the stored count. The second "|" field of the reply is read
                // as "name=number", and that number sets the range 1..number.
                string buffer = FsmUSBComm.SendTextAndReceiveText("=MEM|COUNT", 6000);
                if (buffer == null || buffer == "")
                {
                    return;
                }
                string[] tmp = buffer.Split('|');
                string str = tmp[1];
                int mems = int.Parse(str.Split('=')[1]);
                // With no stored records, the download ends with an information message and
                // OnDownloadCompleated(true).
                if (mems == 0)
                {
                    OnDownloadCompleated(true);
                    FsmText.ShowInformationMessage(FsmText.MESSAGE_MEMORY_NONE);
                    return;
                }
                pnlIndex.SetRange(1, mems);
            }

            // Check
            if (preCheck(false, isParent_))
            {
                OnDownloadCompleated(true);
                return;
            }

            // Connect Splicer
            FsmUSBComm.StartTransfer();
            ClearGrid();

            // Start progress bar
            progressStart(0, 100, "[ " + this.Text + " ] " + FsmText.STATUS_RECEIVING);

            // Status Down
            enableInputItems(false);

            // Clear Grid
            ClearGrid();

            // Receive thread
            BackgroundWorkerDownload.RunWorkerAsync();

        }

        /// <summary>
        /// データ送信処理
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnUpload_Click(object sender, EventArgs e)
        {
            // Parent Mode
            if (sender != null) { isParent_ = false; }
            // Check matching
            if (FsmParam.modelName != modelName_)
            {
                // The grid is only sent to a unit of the model it was loaded or downloaded for.
                FsmText.ShowErrorMessage(FsmText.ERROR_DIFFERENT_MODEL);
                OnUploadCompleated(true);
                return;
            }

            // Is Overwrit
            if (!isParent_ && !FsmText.ShowQuestionMessage(FsmText.MESSAGE_OVERWRITE_SPLICER_SETTINGS))
            {

                // Declining the overwrite question returns quietly; parent-driven runs skip the
                // question.
                return;
            }

            // Check
            if (preCheck(true, false))
            {
                OnUploadCompleated(true);
                return;
            }

            // Check Index No
            if (pnlIndex.StartNumber < startOfData || endOfData < pnlIndex.EndNumber)
            {
                // The panel range must lie inside the range held by the grid: data for 1..10
                // allows 3..5 but not 8..12.
                FsmText.ShowErrorMessage(FsmText.ERROR_INDEX_RANGE_ERROR);
                OnUploadCompleated(true);
                return;
            }

            // Connect Splicer
            FsmUSBComm.StartTransfer();

            // Start progress bar
            progressStart(0, 100, "[ " + this.Text + " ] " + FsmText.STATUS_SENDING);

            // Status Down
            enableInputItems(false);
            // 
            BackgroundWorkerUpload.RunWorkerAsync();
        }

        /// <summary>
        /// データ保存処理
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void btnSave_Click(object sender, EventArgs e)
        {
            // Get Now Time
            DateTime now = DateTime.Now;

            // Save filename
            if (TabFormParameter.loadFileName_ == null)
            {
                // The suggested name is modelNameFPL, the serial, "_MEMORY_" and today's date as
                // yyyy_MM_dd, or else the name of the last loaded file.
                saveloadFileName = FileIO.SaveFile(EXTENTION_FOR_ALL, SavedConfiguration.DirectorySetting, FsmParam.modelNameFPL + "_" + Serial + "_MEMORY_" + now.ToString("yyyy_MM_dd"));
            }
            else
            {
                saveloadFileName = FileIO.SaveFile(EXTENTION_FOR_ALL, SavedConfiguration.DirectorySetting, TabFormParameter.loadFileName_);
            }
            // A null name stops the save; otherwise the chosen folder is stored in
            // SavedConfiguration.DirectorySetting.
            if (saveloadFileName == null) { return; }

            // Set Now filedir
            SavedConfiguration.DirectorySetting = Path.GetDirectoryName(saveloadFileName);

            // Check if the file exist
            if (File.Exists(saveloadFileName))
            {
                // An existing file is overwritten only after the user confirms. roundIndex then
                // clamps the panel range to the grid so only shown records are saved.
                if (FsmText.ShowOverwriteDialog(@"""" + saveloadFileName + @"""") == DialogResult.Cancel)
                {
                    return;
                }
            }

            // Fit index to the data range
            roundIndex();

            // Connect Splicer
            FsmUSBComm.StartTransfer();

            // Status Down
            enableInputItems(false);

            // Start progress bar
            progressStart(0, 100, "[ " + this.Text + " ] " + FsmText.STATUS_SAVING);

            // Save file
            BackgroundWorkerSave.RunWorkerAsync();
        }

        /// <summary>
        /// データ読み込み処理
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void btnLoad_Click(object sender, EventArgs e)
        {
            // Get filename
            saveloadFileName = FileIO.OpenFile(EXTENTION_FOR_ALL, SavedConfiguration.DirectorySetting);
            if (saveloadFileName == null) { return; }
            // The loaded file's name is kept in the shared TabFormParameter.loadFileName_ and
            // offered as the default by later saves and Excel exports.
            TabFormParameter.loadFileName_ = Path.GetFileName(saveloadFileName);

            // Set Now filedir
            SavedConfiguration.DirectorySetting = Path.GetDirectoryName(saveloadFileName);

            // Status Down
            FsmUSBComm.StartTransfer();
            // StartTransfer is paired with the EndTransfer in
            // BackgroundWorkerLoad_RunWorkerCompleted, as for the other workers.
            enableInputItems(false);

            // Clear Grid
            ClearGrid();

            // Start progress bar
            progressStart(0, 100, "[ " + this.Text + " ] " + FsmText.STATUS_LOADING);

            // Open file, Decompless and Decript file thread
            BackgroundWorkerLoad.RunWorkerAsync();
        }

        /// <summary>
        /// Excel書き込み処理
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void btnExcel_Click(object sender, EventArgs e)
        {
            // Get Now Time
            DateTime now = DateTime.Now;

            // Save filename
            if (TabFormParameter.loadFileName_ == null)
            {
                saveloadFileName = FileIO.SaveFile("*.xls", SavedConfiguration.DirectorySetting, FsmParam.modelNameFPL + "_" + Serial + "_MEMORY_" + now.ToString("yyyy_MM_dd"));
            }
            else
            {
                saveloadFileName = FileIO.SaveFile("*.xls", SavedConfiguration.DirectorySetting, TabFormParameter.loadFileName_);
            }
            if (saveloadFileName == null) { return; }

            // Set Now filedir
            SavedConfiguration.DirectorySetting = Path.GetDirectoryName(saveloadFileName);

            // Check if the file exist
            string existsFileNames = "";
            string tempFileName = "";
            // Every file the export will write is checked. 600 columns give three names, x.xls,
            // x_2.xls and x_3.xls, with the suffix inserted before the last four characters.
            int counts = (DGridViewSettings.ColumnCount / EXCEL_MAX) + 1;
            int no = 0;
            do
            {
                tempFileName = saveloadFileName;
                if (no != 0)
                {
                    tempFileName = tempFileName.Insert(tempFileName.Length - 4, "_" + (no + 1).ToString());
                }
                if (File.Exists(tempFileName))
                {
                    existsFileNames += @"""" + Path.GetFileName(tempFileName) + @"""" + Environment.NewLine;
                }
                no++;
            }
            while (no < counts);

            // Check overwet
            if (existsFileNames != "")
            {
                if (FsmText.ShowOverwriteDialog(existsFileNames) == DialogResult.Cancel)
                {
                    return;
                }
            }

            // Connect Splicer
            FsmUSBComm.StartTransfer();

            // Status Down
            enableInputItems(false);

            // Start progress bar
            progressStart(0, 100, "[ " + this.Text + " ] " + FsmText.STATUS_SAVING);

            // Save file
            BackgroundWorkerExcel.RunWorkerAsync();
        }

        /// <summary>
        /// Excel保存（処理なし）
        /// </summary>
        /// <param name="filename"></param>
        public void SaveExcel(string filename)
        {
        }

        /// <summary>
        /// 配列の端と受け取ったデータの数と差し替える
        /// </summary>
        public void roundIndex()
        {
            DelTouchControl del = null;
            // MEM rounds directly; settings tabs round through Invoke on the tab's UI thread.
            if (IsMemoryData)
            {
                roundIndexMem();
                return;
            }
            if (del == null)
            {
                del = new DelTouchControl(() =>
                {
                    roundIndexStd();
                });
            }
            Invoke(del);
        }

        public void roundIndexStd()
        {
            // A disabled panel is reset to 1..1. Otherwise the grid's first and last "No.n"
            // headers give the range it holds.
            if (!pnlIndex.IsEnable) { pnlIndex.SetRange(1, 1); return; }

            // Get edge of index
            int start = int.Parse(DGridViewSettings.Columns[0].HeaderText.Replace(NUMBERING, ""));
            int end = int.Parse(DGridViewSettings.Columns[DGridViewSettings.ColumnCount - 1].HeaderText.Replace(NUMBERING, ""));

            // Reset Index
            if (pnlIndex.formatError) { pnlIndex.SetRange(start, end); return; }
            if (pnlIndex.IsEnable && DataCompleted)
            {
                // The panel range is clamped to the grid's: grid 1..10 and panel 3..20 become
                // 3..10. A format error resets it to the whole grid range instead.
                if (pnlIndex.StartNumber >= start) { start = pnlIndex.StartNumber; }
                if (pnlIndex.EndNumber <= end) { end = pnlIndex.EndNumber; }

                // Reset
                pnlIndex.SetRange(start, end);
            }
        }

        /// <summary>
        /// メモリ関数のみ表示の場合
        /// </summary>
        public void roundIndexMem()
        {
            // Works like roundIndexStd, but the range comes from the row headers.
            if (!pnlIndex.IsEnable) { pnlIndex.SetRange(1, 1); return; }

            // Get edge of index
            int start = int.Parse(((string)DGridViewSettings.Rows[0].HeaderCell.Value).Replace(NUMBERING, ""));
            int end = start;
            // Searches back from the last row for a numbered header, because in the multi-fiber
            // layout only the first row of each record is numbered.
            for (int i = 0; i < DGridViewSettings.RowCount; i++)
            {
                if (DGridViewSettings.Rows[DGridViewSettings.RowCount - 1 - i].HeaderCell.Value != null)
                {
                    end = int.Parse(((string)DGridViewSettings.Rows[DGridViewSettings.RowCount - 1 - i].HeaderCell.Value).Replace(NUMBERING, ""));
                    break;
                }
            }

            // Reset Index
            if (pnlIndex.formatError) { pnlIndex.SetRange(start, end); return; }
            if (pnlIndex.IsEnable && DataCompleted)
            {
                if (pnlIndex.StartNumber >= start) { start = pnlIndex.StartNumber; }
                if (pnlIndex.EndNumber <= end) { end = pnlIndex.EndNumber; }

                // Reset
                pnlIndex.SetRange(start, end);
            }
        }

        /// <summary>
        /// \リセット初期化する。
        /// </summary>
        private void ResetColumn(int column)
        {
            // Restores one column to the initial values of the newly chosen mode; MEM grids are
            // left alone.
            if (IsMemoryData) { return; }
            for (int i = 0; i < parameterCollection.Count; i++)
            {
                ParameterDefinition definition = parameterCollection[i].definition;
                if (definition.type == ParameterDefinition.EnParamType.TYPE_CAPTION) { continue; }

                if (i == rowOfModeSelect_)
                {
                    // The mode row itself stays visible and editable and keeps the value just
                    // chosen.
                    SetCell(DGridViewSettings[column, i], true, true, false);
                }
                else
                {
                    // Get visible
                    bool visible = definition.IsVisible(selectedMode);
                    bool editable = definition.IsEditable(selectedMode);
                    string str = "";
                    // HEAT initial values depend on the column's cached sleeve type, others on
                    // selectedMode, which ComboBox_DropDownClosed set before calling this.
                    if (identifier == "HEAT")
                    {
                        str = definition.GetInitial(sleevetypes[column]);
                    }
                    else
                    {
                        str = definition.GetInitial(selectedMode);
                    }

                    SetCell(DGridViewSettings[column, i], visible, editable, definition.IsNumeral(), str);

                    // Selective
                    if (definition.type == ParameterDefinition.EnParamType.TYPE_ENUM)
                    {
                        if (definition.IsVisible(selectedMode))
                        {
                            // Refressh selecter
                            DataGridViewComboBoxCell comboBox = CreateComboBox(definition, DGridViewSettings[column, i], str);

                            // Refresh panel
                            ReplaceCell(column, i, comboBox);
                        }
                        else
                        {
                            // List parameters are rebuilt: a visible one gets a new combo for the
                            // mode and a hidden one a same-color text cell, both swapped in
                            // through ReplaceCell.
                            DataGridViewTextBoxCell hiddenCell = CreateHiddenCell(DGridViewSettings[column, i], str);
                            ReplaceCell(column, i, hiddenCell);
                        }
                    }
                }
            }

            // Clear Selected
            DGridViewSettings.ClearSelection();
        }

        /// <summary>
        /// 左クリックのみの判定
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void DGridViewSettings_MouseDown(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            DataGridView dgv = (DataGridView)sender;

            // if mouse is right button
            if (e.Button != MouseButtons.Left) { return; }

            // if no data
            if (DGridViewSettings.ColumnCount <= 0 || DGridViewSettings.RowCount <= 0) { return; }

            // other than cell
            DataGridView.HitTestInfo hit = dgv.HitTest(e.X, e.Y);
            // Only a left press on a data cell counts. Its position is kept in DownCell so MouseUp
            // and the combo handlers know which cell is being edited.
            if (hit.Type != DataGridViewHitTestType.Cell) { return; }

            // The cell's Target Index
            int row = hit.RowIndex;
            int col = hit.ColumnIndex;

            // Mouse down position
            DownCell.SetPosition(col, row);

            // Set SelectedMode
            selectedMode = null;
            if (rowOfModeSelect_ >= 0)
            {
                // The column's mode value is read for later list building. On grids without a mode
                // row, selectedMode stays null.
                selectedMode = DGridViewSettings[col, rowOfModeSelect_].Value.ToString();
            }

            // Reflect the gross pixel ComboBox
            if (DGridViewSettings[col, row].GetType().Equals(typeof(System.Windows.Forms.DataGridViewComboBoxCell)))
            {
                try
                {
                    // A combo cell opens only when its next row is shown or it is the last row, so
                    // a list is not dropped from a row cut off at the bottom. Any exception
                    // cancels the open. Otherwise edit mode starts and the list drops down, so one
                    // click opens it.
                    if (row == DGridViewSettings.RowCount - 1 || DGridViewSettings.Rows[row + 1].Displayed) { DGridViewSettings.CurrentCell = DGridViewSettings[col, row]; }
                    else { return; }
                }
                catch { return; }

                // Enter edit mode
                if (!DGridViewSettings.BeginEdit(true)) { return; }

                // DropDown
                if (DGridViewSettings.EditingControl.GetType().Equals(typeof(System.Windows.Forms.DataGridViewComboBoxEditingControl)))
                {
                    ((DataGridViewComboBoxEditingControl)DGridViewSettings.EditingControl).DroppedDown = true;
                }
            }
        }

        /// <summary>
        /// マウスアップ処理(左のみ)
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void DGridViewSettings_MouseUp(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            // if mouse is right button
            if (IsMemoryData) { return; }
            // MouseUp opens date and numeric dialogs only on settings grids, only for a single
            // selected cell, and only when the press and release hit the same cell.
            if (e.Button != MouseButtons.Left) { return; }

            // if num data
            if (DGridViewSettings.ColumnCount <= 0 || DGridViewSettings.RowCount <= 0) { return; }

            // multi select
            if (DGridViewSettings.SelectedCells.Count > 1) { return; }

            // other than cell
            DataGridView dgv = (DataGridView)sender;
            DataGridView.HitTestInfo hit = dgv.HitTest(e.X, e.Y);
            if (hit.Type != DataGridViewHitTestType.Cell) { return; }

            // The cell's  Target Index
            int row = hit.RowIndex;                   /* Row No.  */
            int col = hit.ColumnIndex;                /* Col No.  */

            // Cell mouse downed and upped is different
            if (!DownCell.IsEqual(col, row)) { return; }

            // Get current parameter info
            ParameterDefinition definition = parameterCollection[row].definition;

            // Init mode
            selectedMode = null;
            if (rowOfModeSelect_ >= 0)
            {
                // The mode is read again for the released cell. A null value or a non-editable
                // parameter gets no dialog.
                selectedMode = DGridViewSettings[col, rowOfModeSelect_].Value.ToString();
            }

            // Check Value
            if (DGridViewSettings[col, row].Value == null || !definition.IsEditable(selectedMode)) { return; }

            // All other than ComboBox&Date
            if (definition.type == ParameterDefinition.EnParamType.TYPE_DATE)
            {
                // Create
                FormDateInput dialog = new FormDateInput(definition.min, definition.max, (string)DGridViewSettings[col, row].Value);

                // Only show free input dialog
                if (dialog.GetShowFlag() && dialog.ShowDialog() == DialogResult.OK)
                {
                    // The dialog result is written and committed at once with EndEdit.
                    DGridViewSettings[col, row].Value = dialog.resultValue;
                    DGridViewSettings.EndEdit();
                }
                return;
            }
            else
            {
                // Numeric cells are read-only because SetCell got IsNumeral as readOnly, so
                // FormSliderInput is their only way to change value. Other text cells are edited
                // with F2.
                if (definition.IsNumeral())
                {
                    // Create
                    FormSliderInput dialog = new FormSliderInput(definition, selectedMode, (string)DGridViewSettings[col, row].Value);

                    // Only show free input dialog
                    if (dialog.GetShowFlag() && dialog.ShowDialog() == DialogResult.OK)
                    {
                        DGridViewSettings[col, row].Value = dialog.resultValue;
                        DGridViewSettings.EndEdit();
                    }
                    return;
                }
            }
        }

        /// <summary>
        /// EditingControl handler
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void DGridViewSettings_EditingControlShowing(object sender, DataGridViewEditingControlShowingEventArgs e)
        {
            if (IsMemoryData) { return; }

            // Comboboxと
            ComboBox cb = e.Control as ComboBox;
            if (cb != null)
            {
                // The grid reuses its editing controls, so each handler is removed before being
                // added to keep it attached only once.
                cb.KeyDown -= new KeyEventHandler(comboBox_KeyDown);
                cb.KeyDown += new KeyEventHandler(comboBox_KeyDown);
                cb.DropDownClosed -= new EventHandler(ComboBox_DropDownClosed);
                cb.DropDownClosed += new EventHandler(ComboBox_DropDownClosed);
            }
        }

        /// <summary>
        /// Event ComboBox Enter Key handler
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void comboBox_KeyDown(object sender, KeyEventArgs e)
        {
            if (IsMemoryData) { return; }
            // Any key in the list moves DownCell to the selected cell and drops the list down, so
            // keyboard edits are tracked like mouse ones.
            DownCell.SetPosition(DGridViewSettings.SelectedCells[0].ColumnIndex, DGridViewSettings.SelectedCells[0].RowIndex);
            ((DataGridViewComboBoxEditingControl)DGridViewSettings.EditingControl).DroppedDown = true;
        }

        /// <summary>
        /// After DownDownList closed
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ComboBox_DropDownClosed(object sender, EventArgs e)
        {
            if (IsMemoryData) { return; }
            string target = (string)((ComboBox)sender).SelectedItem;

            // When the mode is changed
            if (DownCell.Row == rowOfModeSelect_)
            {
                // Changing the mode row asks first, because ResetColumn replaces every other value
                // in that column. Declining cancels the edit.
                DialogResult answer = MessageBox.Show(FsmText.MESSAGE_RESET_ALL_PARAMETER, "Data Connection For 31/41 Series", MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                if (answer == DialogResult.Yes)
                {
                    DGridViewSettings[DownCell.Column, DownCell.Row].Value = target;
                    selectedMode = target;
                    if (parameterCollection[DownCell.Row].definition.identifier == ID_SLEEVETYPE)
                    {
                        // When the list does not start with BLANK, as on the "No.1" column where
                        // it was removed, the index is shifted by one: SelectedIndex 0 gives
                        // SLEEVE_LIST[1].
                        if ((string)((ComboBox)sender).Items[0] == "BLANK")
                        {
                            sleevetypes[DownCell.Column] = SLEEVE_LIST[((ComboBox)sender).SelectedIndex];
                        }
                        else
                        {
                            sleevetypes[DownCell.Column] = SLEEVE_LIST[((ComboBox)sender).SelectedIndex + 1];
                        }
                    }
                    ResetColumn(DownCell.Column);
                }
                else
                {
                    // Cancel to edit
                    DGridViewSettings.CancelEdit();
                }
            }
            else
            {
                // Other rows simply take the selected text, and EndEdit below then leaves edit
                // mode in both cases.
                DGridViewSettings[DownCell.Column, DownCell.Row].Value = target;
            }
            // Clear edit mode
            DGridViewSettings.EndEdit();
        }

        /// <summary>
        /// Descripntion for Selected Cell
        /// </summary>
        private struct CellPosition
        {
            /// <summary>
            /// Column_ and Row_ start at 0 in a default struct, so the constructor and
            /// ResetPosition set -1, -1 to mean no cell.
            /// </summary>
            private int Column_;
            private int Row_;

            // Getter only
            public int Column { get { return Column_; } }
            public int Row { get { return Row_; } }

            public void ResetPosition()
            {
                SetPosition(-1, -1);
            }

            public void SetPosition(int column, int row)
            {
                Column_ = column; Row_ = row;
            }

            /// <summary>
            /// True only when both indexes are zero or more.
            /// </summary>
            public bool IsSelected { get { return (Column_ < 0 || Row_ < 0) == false; } }

            public bool IsEqual(int column, int row)
            {
                return column == Column_ && row == Row_;
            }
        }

        /// <summary>
        /// Parentでのデータ転送処理終了のコールバック関数
        /// </summary>
        /// <param name="flag"></param>
        public delegate void CompleatedThread(bool flag);
        #endregion
    }
}
