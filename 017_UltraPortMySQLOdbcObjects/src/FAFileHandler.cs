namespace UltraPortMySQLOdbcObjects
{
    using System;
    using System.IO;
    using System.Collections.Generic;
    using System.Text;

    /// <summary>
    /// Reads an HL7 file in blocks, finds the MSH marker with its delimiters, maps each message's
    /// byte range and caches message text up to BufferSize characters. Only one file is open at a
    /// time; opening another clears the map, the cache and the stream.
    /// </summary>
    internal class FAFileHandler
    {
        SQLSchemaAPIKey MyKey;
        HL7MessageEncoder MyEncoder;
        public void ClearErrors()
        {
            this.LastException.Clear();
        }
        public bool IsError
        {
            get
            {
                return LastException.HasException();
            }
            private set { }
        }
        private void SetException(string sErrMsg, string sMethod = "N/A", int iErrorNumber = 0)
        {
            this.LastException.SetException(sErrMsg, sMethod, iErrorNumber);
        }
        public string LastError
        {
            get
            {
                return this.LastException.ExceptionMessage;
            }
        }
        public HTException LastException { get; private set; } = new HTException();

        public EHFA_ErrorType FAError { get; set; } = EHFA_ErrorType.EHFA_NoFileIsOpen;

        public string MyFileName { get; private set; } = "";
        private VBFunctions oVB = new VBFunctions();


        #region "Segment & Batch References"

        public long BlockSize { get; set; } = (1024 * 1000) * 2;   // Size in Bytes of each read - default = 2.048 MB

        // for the buffer read/write.
        public int BufferSize { get; set; } = (1024 * 1000) * 2;

        public SortedList<long, string> MessageBuffer { get; set; } = new SortedList<long, string>();



        /// <summary>
        /// Keeps all references (Message Map) to the objects (currently in process) the client
        /// has opened. Keeps track of large segments and what not.
        /// </summary>
        public List<FAMapMetric> MessageMap { get; set; } = new List<FAMapMetric>();

        #endregion "Segment & Batch References"
        /// <summary>
        /// The encoder is copied so that setting delimiters detected in a file never changes the
        /// caller's encoder object.
        /// </summary>
        public FAFileHandler(SQLSchemaAPIKey oKey, HL7MessageEncoder preferredEncoder = null)
        {
            MyKey = oKey;
            if (preferredEncoder != null)
            {
                MyEncoder = preferredEncoder.Copy();

            }
            else
            {
                MyEncoder = MyKey.NewEncoder();
            }
        }

        public bool IsOpen { get; private set; }




        /// <summary>
        /// Gets the size (bytes) of the active file.
        /// </summary>
        public long MyFileSize { get; private set; }


        /// <summary>
        /// Gets or sets the maximum number of segments that may be loaded
        /// in a single request. 0 = [all]
        /// </summary>
        public int MaxLoad { get; set; }

        private int BufferUsed { get; set; }

        /// <summary>
        /// Caches the text of one mapped message, keyed by its starting byte. The file position is
        /// saved first and restored afterwards, because FindMarkers goes on scanning from where
        /// this read started.
        /// </summary>
        private bool AddToBuffer(FAMapMetric oMet)
        {
            // The check runs before the add, so the last message added can take BufferUsed past
            // BufferSize. BufferUsed counts characters, not bytes.
            if (BufferUsed > BufferSize)
            {
                // nope. Buffer is full. Return 
                return false;
            }
            long N = this.MyFilePosition;   // Save so we can return to where we were.
            string sMsg = InternalGetMsgString(oMet);
            // An empty read means the seek or the read failed, so the metric stays unbuffered and
            // later lookups go back to the file.
            if (sMsg.Length == 0) { this.SetFilePosition(N); return false; }
            try
            {
                // SortedList.Add throws on a duplicate key, so a message already cached lands in
                // the catch and returns false without counting its size twice.
                this.MessageBuffer.Add(oMet.StartingPosition, sMsg);
                this.BufferUsed += sMsg.Length;
                oMet.Buffered = true;
                return SetFilePosition(N);   // restore so returning object doesn't desync
            }
            catch
            {
                return false;
            }
        }



        /// <summary>
        /// Gets the Message String (HL7 message) at the provided TRUE INDEX (not C# 0 Based) 
        /// from the current Message Map presumes there is a file open and a Message Map to work 
        /// from.
        /// </summary>
        /// <param name="Index"></param>
        /// <returns></returns>
        public string GetMsgString(int Index)
        {
            // Index is 1-based: 1 is the first message and Count is the last. Zero, negatives and
            // anything past Count set error 42300 and return an empty string.
            if (Index <= 0 || Index > this.MessageMap.Count)
            {
                SetException("No message at index #" + Index.ToString(), "GetMessageString()", 42300); return "";
            }
            FAMapMetric oMet = this.MessageMap[Index - 1];
            return GetMsgString(oMet);
        }


        public string GetMsgString(FAMapMetric oMet)
        {
            try
            {
                // If the Buffered flag is set but the key is missing (for example after Clear),
                // this falls through and reads the message from the file again.
                if (oMet.Buffered)
                {
                    int x = this.MessageBuffer.IndexOfKey(oMet.StartingPosition);
                    if (x >= 0) { return this.MessageBuffer.Values[x]; }
                }

                return InternalGetMsgString(oMet);

            }
            catch (Exception EX)
            {
                SetException(EX.Message, "GetMsgString()", 443311);
                FAError = EHFA_ErrorType.EHFA_SystemError;
                return "";
            }
        }

        /// <summary>
        /// Retrieves the specified HL7 message and returns it [in its found format) as 
        /// a string. NO automatic transformation/encoding is performed. Nor is it done by this [entire]
        /// set of HL7 libraries.
        /// </summary>
        /// <param name="oMet"></param>
        /// <returns></returns>
        internal string InternalGetMsgString(FAMapMetric oMet)
        {
            // This moves the file position and leaves it after the message, so callers that need
            // the old position must save and restore it.
            try
            {
                if (this.SetFilePosition(oMet.StartingPosition) == false) return "";
                // ItemSize comes from FAMapMetric, so the length read depends on how that type
                // derives size from the start and end positions.
                byte[] buff = new byte[oMet.ItemSize];
                int iRead = InternalTextIO.ReadFull(this.MyFS, buff);
                ClearErrors();
                // The positions are byte offsets (see ReadBlock); the message's bytes are decoded
                // with the system code page (Encoding.Default).
                return Encoding.Default.GetString(buff, 0, iRead);
            }
            catch (Exception EX)
            {
                SetException(EX.Message, "GetMsgString()", 443311);
                FAError = EHFA_ErrorType.EHFA_SystemError;
                return "";
            }
        }

        /// <summary>
        /// Finds all markers (MSH/HSH Characters) in the current file, puts them
        /// in the message map, then trims the map based on the request. This presumes
        /// the message encoder [in this object] is already setup with all of the 
        /// correct delimiters and encoding characters. Check FAError for any errors
        /// encountered during processing.
        /// The calling method MUST determine the exact string to search for MSA OR HSH and 
        /// pass it as a parameter.
        /// </summary>             
        internal List<FAMapMetric> FindMarkers(string marker)
        {
            // Scans the whole file from byte 0 block by block. Each hit starts a new metric and
            // ends the previous one one byte before it. The block position plus the in-block index
            // gives the absolute byte offset.
            List<FAMapMetric> MyMessageMap = new List<FAMapMetric>();
            if (!this.IsOpen) { return MyMessageMap; }
            if (this.SetFilePosition(0) == false) { return MyMessageMap; }
            int xC = 0;
            while (true)
            {
                xC++;
                // xC only cycles between 1 and 50 and affects nothing else here.
                if (xC > 50) { xC = 0; }

                long Pos = MyFilePosition;
                string sBlock = ReadBlock();
                long bytesLeft = this.BytesRemaining;
                int idx = sBlock.IndexOf(marker, 0);
                if (idx < 0)
                {
                    // didn't find the message string. Back up the length of the marker and read again.
                    if (bytesLeft <= 0)
                    {
                        break;
                    }
                    // With no hit, the next read starts marker.Length characters before the end of
                    // this block, so a marker split across two blocks is still found. Example: a
                    // 2,048,000-character block and a 9-character marker restart at Pos +
                    // 2,047,991.
                    if (this.SetFilePosition(Pos + (sBlock.Length - marker.Length)) == false)
                    {
                        return new List<FAMapMetric>();   // error occurred.
                    }
                    continue;  // read in the next block.
                }


                long lastE = 0;
                while (idx >= 0)
                {
                    FAMapMetric Met = new FAMapMetric();
                    Met.StartingPosition = Pos + idx;  // file position (absolute)
                    // A message's end is only known once the next marker is found, so the previous
                    // entry is closed and cached here. The newest entry stays open until the
                    // fix-up after the loop.
                    if (MyMessageMap.Count > 0)
                    {
                        MyMessageMap[MyMessageMap.Count - 1].EndingPosition = Met.StartingPosition - 1;

                        this.AddToBuffer(MyMessageMap[MyMessageMap.Count - 1]);

                        // With MaxLoad set, the scan stops once MaxLoad entries exist, before the
                        // new hit is added.
                        if (this.MaxLoad > 0)
                        {
                            if (MyMessageMap.Count >= this.MaxLoad)
                            {
                                break;
                            }
                        }
                    }
                    MyMessageMap.Add(Met);
                    lastE = Met.StartingPosition + marker.Length;
                    int idx2 = idx;
                    // The search resumes 3 characters past the hit, which skips the "MSH" of the
                    // current match.
                    idx = sBlock.IndexOf(marker, idx2 + 3);
                }
                if (this.MaxLoad > 0 && MyMessageMap.Count >= this.MaxLoad)
                {
                    break;
                }
                if (this.BytesRemaining <= 0)
                {
                    break;
                }
                // we're not quite done. Move file pointer ahead from last find, if any left.
                if (lastE < MyFileSize) { this.SetFilePosition(lastE); }
            }   // END WHILE [TRUE] LOOP

            // If nothing is found, the map is empty and FAError is EHFA_FileHasNoMessages;
            // OpenTheFile then clears the handler and keeps that error.
            if (MyMessageMap.Count == 0)
            {
                if (FAError == EHFA_ErrorType.EHFA_SystemError) { return MyMessageMap; }
                this.SetException("File contains no HL7 messages.", "FindMarkers()", 9001231);
                FAError = EHFA_ErrorType.EHFA_FileHasNoMessages;
                return MyMessageMap;
            }
            else if (MyMessageMap.Count == 1)
            {
                // With a single message, its end is never set inside the loop, so it runs to the
                // end of the file.
                if (MyMessageMap[0].EndingPosition <= MyMessageMap[0].StartingPosition)
                {
                    MyMessageMap[0].EndingPosition = this.MyFileSize;
                    this.AddToBuffer(MyMessageMap[0]);
                }
            }
            else
            {
                // fixup ending positions.
                for (int i = 1; i < MyMessageMap.Count; i++)
                {
                    MyMessageMap[i - 1].EndingPosition = MyMessageMap[i].StartingPosition - 1;
                    if (this.BufferUsed < this.BufferSize && MyMessageMap[i - 1].Buffered == false)
                    {
                        this.AddToBuffer(MyMessageMap[i - 1]);
                    }
                }
                if (MyMessageMap[MyMessageMap.Count - 1].EndingPosition <= MyMessageMap[MyMessageMap.Count - 1].StartingPosition)
                {
                    MyMessageMap[MyMessageMap.Count - 1].EndingPosition = this.MyFileSize;
                }
                if (this.BufferUsed < this.BufferSize && MyMessageMap[MyMessageMap.Count - 1].Buffered == false)
                {
                    this.AddToBuffer(MyMessageMap[MyMessageMap.Count - 1]);
                }
            }

            // there could be a request for a specific number of segments/messages to be loaded. Check and trim if needed
            if (this.MaxLoad > 0)
            {
                // Trims the list to MaxLoad entries, although the scan above normally stops at
                // MaxLoad already. RemoveRange starts at index MaxLoad - 1. Example: Count 12 and
                // MaxLoad 10 remove 2 items starting at index 9.
                if (MyMessageMap.Count > this.MaxLoad)
                {
                    int temp = MyMessageMap.Count - this.MaxLoad;
                    MyMessageMap.RemoveRange(this.MaxLoad - 1, temp);
                }
            }
            return MyMessageMap;
        }





        /// <summary>
        /// Initial open of a file will read the first block and do an initial
        /// identification of marker (MSA/HSH). It evaluates the exact delimiters and
        /// encoding characters used as well.
        /// </summary>
        /// <returns></returns>
        internal string IdentifyMarker()
        {
            // Reads the first block from the current position, finds "MSH" (case-insensitive,
            // 1-based InStr), and treats the next 6 characters as field delimiter, 4 encoding
            // characters, field delimiter. It returns "MSH" plus those 6 characters as the search
            // marker, or an empty string with the handler cleared.
            try
            {
                string sBlock = this.ReadBlock();
                int i = 1;
                int x = oVB.InStr(i, sBlock, "MSH", true);
                if (x == 0)
                {
                    Clear();
                    this.SetException("No MSH Segment detected.", "IdentifyMarker()", 600901);
                    FAError = EHFA_ErrorType.EHFA_FileHasNoMessages;
                    return "";
                }

                // Example: "MSH|^~\&|" gives test "|^~\&|". Characters 1 and 6 must match, and
                // characters 2 to 5 must pass SetEncodingCharacters.
                string test = oVB.Mid(sBlock, x + 3, 6);
                while (true)
                {
                    // just grab the first 6 characters after MSH and ensure they are all the same expected for delimiters and encoding.
                    string sFieldDel = oVB.Mid(test, 1, 1);
                    string sFieldDel2 = oVB.Mid(test, 6, 1);
                    if (sFieldDel == sFieldDel2)
                    {
                        MyEncoder.FieldDelimiter = sFieldDel;
                        string sEncoding = oVB.Mid(test, 2, 4);
                        if (MyEncoder.SetEncodingCharacters(sEncoding))
                        {
                            break;  // got it!
                        }
                    }
                    // On a failed candidate, the next InStr starts 3 characters further on from
                    // the previous start. It advances i, not x, so the same MSH can be retried
                    // until i passes it.
                    i = i + 3;
                    // If the search start passes the block length minus 3, the block is treated as
                    // having no valid MSH. Only the first block is ever checked.
                    if (i >= (sBlock.Length - 3)) { Clear(); this.SetException("No MSH Segment detected.", "IdentifyMarker()", 600901); FAError = EHFA_ErrorType.EHFA_FileHasNoMessages; return ""; }
                    x = oVB.InStr(i, sBlock, "MSH", true);
                    if (x == 0) { Clear(); this.SetException("No MSH Segment detected.", "IdentifyMarker()", 600901); FAError = EHFA_ErrorType.EHFA_FileHasNoMessages; return ""; }

                    test = oVB.Mid(sBlock, x + 3, 6);
                }
                return "MSH" + test;
            }
            catch (Exception EX)
            {
                Clear();
                this.SetException(EX.Message, "IdentifyMarker()", 34300);
                FAError = EHFA_ErrorType.EHFA_SystemError;
                return "";
            }
        }




        #region  "File I/O Functions"
        public FileStream MyFS { get; set; }   // our file reference when it's opened



        /// <summary>
        /// Quick way to get where we're at in the active file.
        /// </summary>
        public long MyFilePosition
        {
            get
            {
                try
                {
                    return MyFS.Position;

                }
                catch
                {
                    // If no stream is open, position 0 is returned instead of throwing, so
                    // BytesRemaining and the scans see the start of the file.
                    return 0;
                }
            }
        }
        /// <summary>
        /// Determines how many characters remain to be processed in the active file.
        /// </summary>
        public long BytesRemaining
        {
            get
            {
                if (this.IsOpen == false) { return 0; }
                return this.MyFileSize - this.MyFilePosition;
            }
        }

        /// <summary>
        /// Sets the actually byte position for the file pointer.
        /// </summary>
        /// <param name="newPosition"></param>
        /// <returns> True if move is successful.</returns>
        public bool SetFilePosition(long newPosition)
        {
            try
            {
                ClearErrors();
                // basic methods to check and setting the move pointer. Used anywhere needed.
                if (!this.IsOpen)
                {
                    SetException("File is not open!", "SetFilePosition()", 40206);
                    this.FAError = EHFA_ErrorType.EHFA_NoFileIsOpen;
                    return false;
                }
                ClearErrors();
                // A seek past the end is recorded as an error but still performed and returns
                // true, and ClearErrors has already run, so callers only see this through IsError
                // or FAError.
                if (newPosition > this.MyFileSize)
                {
                    SetException("Invalid Seek Pointer!", "SetFilePosition()", 52300);
                    FAError = EHFA_ErrorType.EHFA_FileAccessError;
                }
                MyFS.Seek(newPosition, SeekOrigin.Begin);
                return true;
            }
            catch (Exception EX)
            {
                SetException(EX.Message, "SetFilePosition()", 100493);
                FAError = EHFA_ErrorType.EHFA_SystemError;
                return false;
            }
        }

        /// <summary>
        /// Reads a block from the active file, based on the current file pointer and as long
        /// as there are BytesRemaining. In normal operation this is the first 2 MB (the default) size 
        /// of the file, but this could be changed.
        /// </summary>
        public string ReadBlock()
        {
            try
            {
                ClearErrors();
                if (!this.IsOpen)
                {
                    SetException("No File Is Open!", "ReadBlock()", 564461);
                    FAError = EHFA_ErrorType.EHFA_NoFileIsOpen;
                    return "";
                }
                long bLeft = this.BytesRemaining;
                if (bLeft <= 0) { return ""; }

                // A read is capped at BlockSize and at int.MaxValue, the largest length a byte
                // array and FileStream.Read accept.
                if (bLeft > this.BlockSize)
                {
                    bLeft = BlockSize;
                }
                // prevent out of memory - hard cap to 2GB of read.
                if (bLeft > int.MaxValue) { bLeft = int.MaxValue; }

                // otherwise we go ahead with the read.
                byte[] buffer = new byte[bLeft];
                int iRead = InternalTextIO.ReadFull(MyFS, buffer);


                // Only the bytes read are decoded, one character per byte (ISO-8859-1), so an
                // index in the block is a byte offset in the file. The marker and the delimiters
                // searched for are ASCII, the same in the system code page.
                return Encoding.GetEncoding(28591).GetString(buffer, 0, iRead);
            }
            catch (Exception EX)
            {
                SetException(EX.Message, "ReadBlock()", 1022324);
                // Any read failure closes the file and clears the map and cache, not just this
                // read.
                Clear();
                FAError = EHFA_ErrorType.EHFA_SystemError;
                return "";
            }
        }

        /// <summary>
        /// Clears all references in object that keeps track of the active file.
        /// </summary>
        public bool Clear()
        {
            this.MessageMap.Clear();
            this.MessageBuffer.Clear();
            this.BufferUsed = 0;
            // Clear leaves FAError at EHFA_NoFileIsOpen. Callers that want to keep an earlier
            // error must save it and set it again, as OpenTheFile does.
            this.IsOpen = false;   // just clears file open flag.
            this.MyFileSize = 0;
            this.FAError = EHFA_ErrorType.EHFA_NoFileIsOpen;

            try
            {
                if (this.MyFS != null)
                {


                    try
                    {
                        this.MyFS.Close();

                    }
                    catch { }
                    try
                    {

                        this.MyFS.Dispose();
                    }
                    catch { }
                    try
                    {
                        MyFS = null;
                    }
                    catch { }
                }
                return true;

            }
            catch
            {
                MyFS = null;
                return false;
            }
        }
        /// <summary>
        /// Used to open the HL7 file, and meanwhile it fills MyMessageMap until
        /// the file is closed. Segments can be accessed individually. Here also 
        /// every segment is identified (first segment only is opened) to determine
        /// the exact delimiters/markers used. Default is HEX 0D (13 Decimal - carriage return).
        /// </summary>
        /// <param name="sFileName">Complete file path to file.</param>
        /// <returns></returns>
        public bool OpenTheFile(string sFileName)
        {
            this.Clear();

            ClearErrors();
            this.MyFileName = sFileName;
            try
            {
                if (string.IsNullOrEmpty(sFileName))
                {
                    this.SetException("Invalid file name!", "HL7FileAnalysis()", 55431);
                    return false;
                }
                try
                {
                    // FileShare.None keeps other processes from opening the file until Clear
                    // closes it.
                    this.MyFS = new FileStream(this.MyFileName, FileMode.Open, FileAccess.Read, FileShare.None);
                }
                catch (Exception EXO)
                {
                    this.SetException(EXO.Message, "OpenHL7File()", 1004774);
                    Clear();
                    this.FAError = EHFA_ErrorType.EHFA_FileAccessError;
                    return false;
                }
                this.IsOpen = true;
                this.MyFileSize = this.MyFS.Length;
                // Files under 20 bytes are rejected before any marker search; this is the size
                // limit the code applies.
                if (this.MyFileSize < 20)
                {
                    Clear();
                    this.SetException("Invalid HL7 File!", "HL7FileAnalysis()", 55542);
                    this.FAError = EHFA_ErrorType.EHFA_FileHasNoMessages;
                    return false;
                }


                // this reads first blocksize (usually) of the file and 
                // determines the type of segments in the file (high-lights or standard HL7) as 
                // well as the delimiters and encoding characters used.
                string sMarker = IdentifyMarker();
                if (sMarker.Length == 0) { return false; }

                // the file is open, so we should have our MessageEncoder 
                // [HL7Encoding] setup correctly.

                MessageMap = FindMarkers(sMarker);  // should find all markers for us.
                // Clear would reset FAError, so the scan's error is saved and put back.
                if (MessageMap.Count == 0) { var err1 = this.FAError; Clear(); this.FAError = err1; return false; }  // nothing found, or error.
                this.FAError = EHFA_ErrorType.EHFA_NoError;
                return true;
            }
            catch (Exception EX)
            {
                Clear();
                this.SetException(EX.Message, "OpenHL7File()", 1004324);
                this.FAError = EHFA_ErrorType.EHFA_SystemError;
                return false;
            }
        }
        #endregion  // File IO Functions
    }
}
