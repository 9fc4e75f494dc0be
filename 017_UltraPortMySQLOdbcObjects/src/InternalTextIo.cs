/*
 * Reads a whole file, up to a size cap, into either a string decoded with myEncoding or a byte
 * array, holding the file open without sharing only for the duration of the call. ReadAllText and
 * ReadAllBytes follow the same sequence: Clear, OpenTheFile to record FileSize, check the
 * requested block size against FileSize and MaximumCapacity, seek to offset 0 through a
 * TextIOMapMetric, read one block with ReadFull, then Clear again. The read methods catch
 * exceptions instead of passing them on, recording them on LastException, classifying the cause in
 * LastIOError and returning an empty string or array. OperationStarted and OperationEnded bracket
 * each read for timing through OperationTS.
 */
using System;
using System.Data;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Text;

namespace UltraPortMySQLOdbcObjects
{
    internal class InternalTextIO
    {

        public void ClearErrors()
        {
            LastException.Clear();
        }

        public bool IsError
        {
            get { return LastException.HasException(); }
            private set { }
        }


        /// <summary>
        /// Records an error without touching LastIOError, so callers set that separately.
        /// </summary>
        void SetException(string sErrMsg, string sMethod = "N/A", int iErrorNumber = 0)
        {
            LastException.SetException(sErrMsg, sMethod, iErrorNumber);
        }
        public string LastError => LastException.ExceptionMessage;
        public HTException LastException { get; private set; } = new HTException();


        /// <summary>
        /// 30,720,000 bytes; with the default block size of -1 the block is the whole file, so any
        /// larger file is refused.
        /// </summary>
        public int MaximumCapacity { get; set; } = (30720 * 1000);     // 30 MB Size
        /// <summary>
        /// 10,240,000 bytes at first, but each read overwrites it with that call's checked block
        /// size, so afterwards it holds the last read's value.
        /// </summary>
        public long BlockSize { get; set; } = (10240 * 1000);      // 10 MB at a time


        /// <summary>
        /// Decoder for ReadAllText; the overloads taking an Encoding replace it, and the change
        /// stays in effect for later calls on the same instance.
        /// </summary>
        public Encoding myEncoding { get; set; } = Encoding.Default;

        /// <summary>
        /// Set one second apart so OperationTS is positive before any read has run.
        /// </summary>
        public DateTime OperationStarted { get; private set; } = DateTime.Now.AddSeconds(-1);
        public DateTime OperationEnded { get; private set; } = DateTime.Now;
        /// <summary>
        /// OpenTheFile resets it to EHFA_NoFileIsOpen at entry, and failure paths replace that with
        /// a specific cause; Clear leaves it unchanged.
        /// </summary>
        public EHFA_ErrorType LastIOError { get; private set; } = EHFA_ErrorType.EHFA_NoFileIsOpen;

        public string FileName { get; private set; } = "";
        
        /// <summary>
        /// ReadAllText, ReadAllBytes and GetFileSize end every path through Clear, so the stream
        /// and its lock do not outlive those calls.
        /// </summary>
        private FileStream MyFs;  // Main variable to dispose of.

        public InternalTextIO()
        {

        }

        /// <summary>
        /// Closes the stream through Clear if a caller opened a file with OpenTheFile and never
        /// cleared it.
        /// </summary>
        ~InternalTextIO()
        {
            Clear();
        }


        #region Statistics and properties.........................................................

        public TimeSpan OperationTS => OperationEnded - OperationStarted;
        public bool OperationIsRunning { get; private set; }

        public bool IsOpen { get; private set; }

        public bool OpenTheFile(string sFile)
        {
            ClearErrors();
            LastIOError = EHFA_ErrorType.EHFA_NoFileIsOpen;

            // An already open file is closed first, so one instance holds at most one stream.
            if (IsOpen)
            {
                if (!Clear())
                {
                    return false;
                }
            }

            // Set before the existence check, but Clear on the failure paths below resets it to
            // empty.
            FileName = sFile;

            if (!System.IO.File.Exists(sFile))
            {
                Clear();
                LastException.SetException($"File not found!", "TextIO.OpenFile()", 34094);
                LastIOError = EHFA_ErrorType.EHFA_FileDoesNotExist;
                return false;
            }


            try
            {
                // FileShare.None keeps other handles from opening the file while this stream is
                // open; an open that fails for any reason, including the file being in use, is
                // reported as EHFA_FileAccessError.
                MyFs = new FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.None);
            }
            catch (Exception ex)
            {
                Clear();
                LastException.SetException(ex.Message, "TextIO.OpenFile()", 34094);
                LastIOError = EHFA_ErrorType.EHFA_FileAccessError;
                return false;
            }

            // Captured once at open time, and BytesRemaining works from this value rather than the
            // current stream length.
            FileSize = MyFs.Length;
            IsOpen = true;
            return true;
        }

        public long FileSize { get; private set; }

        public long FilePosition
        {
            get
            {
                // -1 signals either no open file or a stream that could not report its position.
                if (!IsOpen)
                {
                    return -1;
                }
                try
                {
                    return MyFs.Position;
                }
                catch
                {
                    return -1;
                }

            }
        }

        public long BytesRemaining
        {
            get
            {
                if (!IsOpen)
                {
                    return -1;
                }
                try
                {
                    // With an open stream this is the unread byte count; for example a 1,000-byte
                    // file at position 400 gives 600.
                    return FileSize - FilePosition;
                }
                catch
                {
                    return -1;
                }
            }
        }
        #endregion


        public string ReadAllText(string sFile, Encoding encoderToUse, long blockSize = -1)
        {
            myEncoding = encoderToUse;
            return ReadAllText(sFile, blockSize);
        }

        public string ReadAllText(string sFile, long blockSize = -1)
        {
            try
            {
                OperationStarted = DateTime.Now;
                OperationEnded = DateTime.Now;

                if (!Clear()) { return ""; }

                if (!OpenTheFile(sFile))
                {
                    OperationEnded = DateTime.Now;
                    return "";
                }

                // A negative block size means the whole file, so -1 on a 5,000-byte file becomes
                // 5,000.
                if (blockSize < 0) { blockSize = FileSize; }   // This is a shortcut flag.


                // A zero-length file returns an empty string and sets EHFA_FileIsBlank without
                // recording an exception, so IsError stays false.
                if (FileSize <= 0)
                {
                    Clear();
                    LastIOError = EHFA_ErrorType.EHFA_FileIsBlank;
                    OperationEnded = DateTime.Now;
                    return "";
                }

                // Unlike ReadAllBytes, a block larger than the file is clamped here instead of
                // rejected.
                if (blockSize > FileSize)
                {
                    blockSize = FileSize;
                }

                // Checked after clamping, so with the default cap a 40,000,000-byte file fails
                // with blockSize -1, while a 5,000,000-byte block of it passes and returns only
                // the first 5,000,000 bytes.
                if (blockSize > MaximumCapacity)
                {
                    Clear();
                    SetException($"Invalid request maximum capacity is {MaximumCapacity} bytes.", "TextIO.ReadAllText()", 334370);
                    LastIOError = EHFA_ErrorType.EHFA_SystemError;
                    OperationEnded = DateTime.Now;
                    return "";
                }
                
                BlockSize = blockSize;

                // Starts at offset 0 with the block size as its end; SetFilePosition uses only the
                // start, so every read begins at the file's first byte.
                TextIOMapMetric oMetaData = new TextIOMapMetric(0, BlockSize);
                if (!SetFilePosition(oMetaData))
                {
                    OperationEnded = DateTime.Now;
                    return "";
                }

                // Only one block is read, so a blockSize smaller than the file returns only the
                // file's beginning.
                string sValue = ReadBlockString();


                OperationEnded = DateTime.Now;
                Clear();             // release the lock on the file.
                return sValue;
            }
            catch (Exception ex)
            {
                Clear();
                LastIOError = EHFA_ErrorType.EHFA_SystemError;
                LastException.SetException(ex.Message, "TextIO.ReadAllText()", 56340);
                return "";
            }
        }


        public byte[] ReadAllBytes(string sFile, Encoding encoderToUse, long blockSize = -1)
        {
            myEncoding = encoderToUse;
            return ReadAllBytes(sFile, blockSize);
        }


        public byte[] ReadAllBytes(string sFile, long blockSize = -1)
        {
            try
            {
                OperationStarted = DateTime.Now;
                OperationEnded = DateTime.Now;

                if (!Clear()) { return new byte[0]; }

                if (!OpenTheFile(sFile))
                {
                    OperationEnded = DateTime.Now;
                    return new byte[0];
                }

                if (blockSize < 0) { blockSize = FileSize; }   // This is a shortcut flag.

                if (FileSize <= 0)
                {
                    Clear();
                    LastIOError = EHFA_ErrorType.EHFA_FileIsBlank;
                    OperationEnded = DateTime.Now;
                    return new byte[0];
                }

                // A block larger than the file is an error here, unlike in ReadAllText; with the
                // default -1 it equals FileSize and passes.
                if (blockSize > FileSize)
                {
                    Clear();
                    SetException("Invalid request file is not this large.", "TextIO.ReadAllText()", 338870);
                    LastIOError = EHFA_ErrorType.EHFA_SystemError;
                    OperationEnded = DateTime.Now;
                    return new byte[0];
                }

                if (blockSize > MaximumCapacity)
                {
                    Clear();
                    SetException($"Invalid request maximum capacity is {MaximumCapacity} bytes.", "TextIO.ReadAllText()", 334370);
                    LastIOError = EHFA_ErrorType.EHFA_SystemError;
                    OperationEnded = DateTime.Now;
                    return new byte[0];
                }

               
                BlockSize = blockSize;

                TextIOMapMetric oMetaData = new TextIOMapMetric(0, BlockSize);

                if (!SetFilePosition(oMetaData))
                {
                    OperationEnded = DateTime.Now;
                    return new byte[0];
                }

                // The array can be shorter than the block if the stream ends early, since
                // ReadBlockBytes trims it to the bytes read.
                byte[] myBytes = ReadBlockBytes();

                OperationEnded = DateTime.Now;
                Clear();             // release the lock on the file.
                return myBytes;
            }
            catch (Exception ex)
            {
                Clear();
                LastIOError = EHFA_ErrorType.EHFA_SystemError;
                LastException.SetException(ex.Message, "TextIO.ReadAllText()", 56340);
                return new byte[0];
            }
        }


        public long GetFileSize(string sFile)  // Opens and gets file size and closes the file.
        {
            if (!OpenTheFile(sFile))
            {
                // A missing or locked file also yields 0, the same as an empty file; LastIOError
                // tells these cases apart.
                return 0;
            }

            long iValue = FileSize;  // we closed the file, set everything to empty, but we wanted just the size....  So now we got it.
            Clear();
            return iValue;
        }


        byte[] ReadBlockBytes()
        {
            byte[] emptyBuffer = new byte[0];  // we use this a lot.

            try
            {
                ClearErrors();

                if (!IsOpen)
                {
                    return emptyBuffer;
                }

                // The block is the smaller of the bytes left and BlockSize; for example 25,000,000
                // remaining with a 10,240,000 block reads 10,240,000.
                long lTmpBytesRemaining = BytesRemaining;
                if (lTmpBytesRemaining <= 0)
                {
                    return emptyBuffer;
                }

                if (lTmpBytesRemaining > BlockSize)
                {
                    lTmpBytesRemaining = BlockSize;
                }


                byte[] myBuffer = new byte[lTmpBytesRemaining];

                // Read is called until the block is full or the stream ends, and the buffer is
                // trimmed to the bytes actually read.
                int iRead = ReadFull(MyFs, myBuffer);
                if (iRead < myBuffer.Length) { Array.Resize(ref myBuffer, iRead); }

                return myBuffer;
            }
            catch (Exception ex)
            {
                Clear();
                LastIOError = EHFA_ErrorType.EHFA_SystemError;
                LastException.SetException(ex.Message, "TextIO.ReadBlock()", 84440);
                return emptyBuffer;
            }
        }

        /// <summary>
        /// Calls Read until the buffer is full or the stream ends, and returns the bytes read.
        /// </summary>
        internal static int ReadFull(Stream stream, byte[] buffer)
        {
            int iRead = 0;
            int iCount;
            // Read can return fewer bytes than requested before the end, so the offset advances by
            // each count; a return of 0 marks end of stream and stops the loop early.
            while (iRead < buffer.Length && (iCount = stream.Read(buffer, iRead, buffer.Length - iRead)) > 0)
            {
                iRead += iCount;
            }
            return iRead;
        }

        string ReadBlockString()
        {
            try
            {
                ClearErrors();

                if (!IsOpen)
                {
                    return "";
                }


                // adjust remaining bytes if the file is not evenly divisable by buffer size (10 meg for example)
                long lTmpBytesRemaining = BytesRemaining;
                if (lTmpBytesRemaining <= 0)
                {
                    return "";
                }

                if (lTmpBytesRemaining > BlockSize)
                {
                    lTmpBytesRemaining = BlockSize;
                }


                byte[] myBuffer = new byte[lTmpBytesRemaining];

                int iRead = ReadFull(MyFs, myBuffer);

                // Only the iRead bytes actually read are decoded, and because each block is
                // decoded alone, a multi-byte character split at the block boundary is not
                // rejoined.
                string sValue = myEncoding.GetString(myBuffer, 0, iRead);

                return sValue;
            }
            catch (Exception ex)
            {
                Clear();
                LastIOError = EHFA_ErrorType.EHFA_SystemError;
                LastException.SetException(ex.Message, "TextIO.ReadBlock()", 84440);
                return "";
            }
        }


        #region Common Control Methods.....................................................

        /// <summary>
        /// Seeks to the metric's starting offset; on failure it closes the file itself, so the
        /// caller only has to return.
        /// </summary>
        bool SetFilePosition(TextIOMapMetric oMetric)
        {
            try
            {
                MyFs.Seek(oMetric.StartingPosition, SeekOrigin.Begin);
                return true;
            }
            catch (Exception ex)
            {
                Clear();
                LastIOError = EHFA_ErrorType.EHFA_SystemError;
                LastException.SetException(ex.Message, "TextIO.SetFilePosition()", 95518);
                return false;
            }
        }


        #endregion



        public bool Clear()
        {
            try
            {
                // State is reset before the stream is touched, and each close step swallows its
                // own exception, so a stream that fails to close still leaves the object marked
                // not open; with no stream this only resets the fields.
                IsOpen = false;
                FileName = "";
                FileSize = 0;


                if (MyFs != null)
                {
                    try
                    {
                        MyFs.Close();
                    }
                    catch
                    { }
                    try
                    {
                        MyFs.Dispose();
                    }
                    catch
                    { }
                    try
                    {
                        MyFs = null;
                    }
                    catch
                    { }
                }  


                return true;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "TextIO.Clear()", 52340);
                LastIOError = EHFA_ErrorType.EHFA_SystemError;
                return false;
            }
        }


    }

    /// <summary>
    /// This is the Internal Maping Index.
    /// </summary>
    internal class TextIOMapMetric
    {
        /// <summary>
        /// Describes a byte range by start and end offsets; ItemSize is end minus start, so (0,
        /// 10,240,000) gives 10,240,000.
        /// </summary>
        public TextIOMapMetric(long startPos, long endPos)
        {
            StartingPosition = startPos;
            EndingPosition = endPos;
        }

        /// <summary>
        /// Stores the same values as the long overload, widened to long.
        /// </summary>
        public TextIOMapMetric(int startPos, int endPos)
        {
            StartingPosition = startPos;
            EndingPosition = endPos;
        }

        public long StartingPosition { get; private set; } = -1;
        public long EndingPosition { get; private set; } = -1;
        public long ItemSize => EndingPosition - StartingPosition;
    }
}
