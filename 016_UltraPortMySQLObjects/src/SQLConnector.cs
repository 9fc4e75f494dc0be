using System;
using System.Text;
using System.Data;
using System.Collections.Generic;
using System.Linq;
using MySql.Data.MySqlClient;


namespace UltraPortMySQLObjects
{


	/// <summary>
	/// Event argument carrying batch position and pass number, plus free text.
	/// </summary>
	public class HTTrainingEventArg:HTExceptionEventArg
	{
		public string AdditionalInfo { get; internal set; } = "";
		public HTTrainingEventArg():base(){}
		internal HTTrainingEventArg(int mNumber,int mCount,int pNumber,string addl){
			BatchIndex = mNumber;
			BatchCount = mCount;
			PassNumber = pNumber;
			AdditionalInfo = addl;
		}
		public int BatchIndex { get; internal set; }
		public int BatchCount { get; internal set; }
		public int PassNumber { get; internal set; }
	}



		public class SqlServerConnector
		{
			internal VBFunctions oVB = null;
			internal readonly SQLSchemaAPIKey myKey;
			internal MySqlConnection myCNN = null;
			public void ClearErrors(){LastException.Clear();}
			public bool IsError {get{return LastException.HasException();}private set{}}
			public string LastError{get{return LastException.ExceptionMessage;}}
			public HTException LastException{get;private set;} = new HTException();
			public string ServerName { get; internal set; } = "";
			public string DatabaseName { get; internal set; } =""; 
			public string SQLUserID { get; internal set; } ="";
			public string SQLPassword { get; internal set; } = "";
			public int    PortNumber { get; internal set; }= 3306;
			public int ConnectionTimeout { get; internal set; } = 30;
			public int CommandTimeout { get; internal set; } = 60;
			/// <summary>
			/// One argument object is reused for every transaction event, so handlers should not
			/// keep it past the call.
			/// </summary>
			private HTExceptionEventArg TransactionEventArg = new HTExceptionEventArg(TransactionCancelledExceptionNumber, "RunTransaction()");

			internal SqlServerConnector( SQLSchemaAPIKey oKey)
			{
				myKey = oKey;
				oVB = myKey.oVB;
			}

			internal SqlServerConnector()
			{
				oVB =new VBFunctions();
			}

			public string SchemaPrefix{get{return myKey.SchemaPrefix;}}

			public bool UseTrustedConnection{get; internal set; } 


			public bool SpecifyPortNumber {get; internal set; }


			public bool RequireSSL { get; internal set; } = false;


			public bool UseDynamicCommandTimeOut { get; set; } = false;

			public bool Validate()
			{

				try
				{
					this.ClearErrors();
					StringBuilder oErrors = new StringBuilder("");
					if(this.ServerName.Length == 0)
					{
						oErrors.Append(Environment.NewLine + "SQL Server Name is missing.");
					}

					if(this.DatabaseName.Length == 0)
					{
						oErrors.Append(Environment.NewLine + "Database Name is missing.");
					}
			
					if(this.ConnectionTimeout < 5)
					{
						oErrors.Append(Environment.NewLine + "Connection Timeout must be a minimum of 5 seconds."); 
					}

					// User ID and password are only required when trusted connections are off.
					if(! UseTrustedConnection)
					{
						if(this.SQLUserID.Length == 0)
						{
							oErrors.Append(Environment.NewLine + "SQL Server User ID is missing.");
						}

						if(this.SQLPassword.Length == 0)
						{
							oErrors.Append(Environment.NewLine + "SQL Server Password is missing.");
						}
					}

					// CommandTimeout is only checked when dynamic timeouts are on.
					if(UseDynamicCommandTimeOut && CommandTimeout < 5)
					{
						oErrors.Append(Environment.NewLine + "Command Timeout must be a minimum of 5 seconds."); 
					}

					// True only when no rule added a line; each failure adds its own line after a
					// newline.
					if(oErrors.ToString().Length == 0)
					{
						return true;
					}
					else
					{
						string msg = "SQL Connector Error(s):" + oErrors.ToString();
						LastException.SetException(msg,"Validate()",32001);
						return false;
					}
				}
				catch(Exception ex)
				{
					LastException.SetException( ex.Message,"Validate()",32001); 
					return false;
				}
			}

			public string ConnectionString
			{
				get
				{
					try
					{
						// Validate runs on every read, so reading this property clears
						// LastException. Invalid settings give an empty string rather than an
						// exception.
						this.ClearErrors();
						if(! Validate()){return "";}


					    // Example with user login, port and SSL set:
					    // "server=db1;database=app;uid=u;pwd=p;SslMode=Required;Port=3306;ConnectionTimeout=30;".
					    string sConnection = "server=" + ServerName + ";database=" + DatabaseName + ";";
					    if(this.UseTrustedConnection)
					    {
						    sConnection = sConnection + "IntegratedSecurity=yes;Uid=auth_windows;";	    
					    }
					    else
					    {
						    sConnection = sConnection + "uid=" + SQLUserID + ";pwd=" + SQLPassword + ";";
					    }

						if(RequireSSL)
						{
							sConnection += "SslMode=Required;";
						}

						if(this.SpecifyPortNumber)
						{
							sConnection = sConnection + "Port=" + this.PortNumber.ToString() + ";";
						}

					    sConnection = sConnection + "ConnectionTimeout=" + this.ConnectionTimeout.ToString() + ";";
   
					    return sConnection;
					}
					catch(Exception ex)
					{
						LastException.SetException(ex.Message,"ConnectionString~",49991); 
						return "";
					}
				}
			}//ConnectionString

			public MySqlCommand CreateCommand()
			{

				try
				{
					if(! VerifyConnection())
					{
						return null;
					}

					return myCNN.CreateCommand();

				}
				catch(Exception ex)
				{
					LastException.SetException(ex.Message,"CreateCommand()",40239);
					return null;
				}
			}//Create Command

			public System.Data.ConnectionState DBConnectionState 
			{
				get
				{
					if(myCNN == null)
					{
						return System.Data.ConnectionState.Closed;
					}
					else
					{
						return myCNN.State;
					}
				}
			}
			public bool IsConnected
			{
				get
				{
					System.Data.ConnectionState cnState  = this.DBConnectionState; 

					// Every state except Closed and Broken counts as connected, including
					// Connecting, Executing and Fetching.
					switch(cnState)
					{
						case System.Data.ConnectionState.Closed : 
							return false;
						case System.Data.ConnectionState.Broken : 
							return false;
						default:
							return true;	
					}
				}
			}//Is Connected

			public bool CloseConnection()
			{
				try
				{
					this.ClearErrors();
					if(myCNN == null)
					{   //nothing to close
						return true;
					}

					// Only a live connection is pooled-cleared and closed; a Closed or Broken one
					// falls straight through to the wait loop and is dropped.
					if(IsConnected)
					{
						MySqlConnection.ClearPool(myCNN);//Should be less intrusive to other open connections		
						myCNN.Close();
					}
                   
					int cnt = 0;
					int rstCnt = 0;
					// Bounded wait: at most about 81 passes of BlockAndWaitFor(5), yielding the
					// thread every 41 passes. After the limit the reference is dropped even if the
					// state still reads connected.
					while (IsConnected)
					{
						cnt = cnt + 1;
						rstCnt = rstCnt +1;
						oVB.BlockAndWaitFor(5); //Give the connection some time to close
						if(rstCnt > 40)
						{
							rstCnt = 0;
							System.Threading.Thread.Sleep(0);
						}
						if(cnt > 80){break;} //Use this as a safety
					}//End While

					myCNN = null;
					return true;
				}
				catch(Exception ex)
				{
					LastException.SetException(ex.Message,"CloseConnection()",31001);
					return false;
				}
			}//Close Connection

			public bool OpenConnection()
			{
				try
				{
					this.ClearErrors();
					if(! Validate()){return false;}
					// An existing connection is always closed before a new one is built, so the
					// connection is never reused across an open call.
					if(IsConnected)
					{
						this.CloseConnection();
					}


					myCNN = new MySqlConnection(ConnectionString);
					myCNN.Open();

					if(IsConnected)
					{
						return true;
					}
					else
					{
						return false;
					}				
				}
				catch(Exception ex)
				{
					LastException.SetException(ex.Message,"OpenConnection()",31120);
					return false;
				}
			}//Open Connection


			/// <summary>
			/// Opens only when not already connected. A connection that is busy still counts as
			/// connected and is reused as it is.
			/// </summary>
			public bool VerifyConnection()
			{
				try
				{
					if(! IsConnected)
					{
						if(! OpenConnection()){return false;}
					}
                  	return true;

				}
				catch(Exception ex)
				{
					LastException.SetException(ex.Message,"VerifyConnection()",31120);
					return false;
				}
			}//Verify Connection




			public int RecordsAffectedByLastSQL { get; private set; } = 0;
			public event EventDelegate TransactionRunning;
			/// <summary>
			/// Raised once per statement, before it runs, with a 1-based position, e.g.
			/// "RunTransaction() #2 of 5". The argument is reset to no error first, so a handler's
			/// error from an earlier statement does not cancel later ones. Only an error left on
			/// the argument is copied into LastException.
			/// </summary>
			private void FireTransactionEvent(int nmOn, int nmOf)
			{
				if(TransactionRunning != null)
				{
					this.TransactionEventArg.LastException.SetNoException(TransactionCancelledExceptionNumber, "RunTransaction() #" + nmOn.ToString() + " of " + nmOf.ToString());
					TransactionRunning(this, this.TransactionEventArg);
					if(this.TransactionEventArg.IsError)
					{
						LastException.SetException(this.TransactionEventArg.LastException);
					}
				}
			}

			/// <summary>
			/// Number put on the shared event argument before each statement; a handler that leaves
			/// the argument in error cancels the transaction.
			/// </summary>
			private static int TransactionCancelledExceptionNumber = 88861;
			/// <summary>
			/// Runs every statement in one transaction on the open connection and commits only
			/// after all succeed. An empty list is an error and nothing is opened. On a cancel or a
			/// failed statement the work is rolled back and the connection is closed.
			/// </summary>
			public bool RunTransaction(List<string> sqlStatements, int commandTimeOut = -1)
			{
				ClearErrors();
				bool transBegan = false;
				MySqlTransaction transaction = null;
				this.RecordsAffectedByLastSQL = 0;
				if(sqlStatements.Count == 0)
				{
					LastException.SetException("Invalid Transaction [No executable SQL Commands]", "RunTransaction()", 941236);
					return false;
				}

				
				// A positive argument wins. Otherwise, with dynamic timeouts on and
				// ConnectionTimeout 30, statements get 30 * 5 = 150 seconds; with them off,
				// CommandTimeout (default 60) is used.
				int myCommandTimeout = commandTimeOut;
				if(myCommandTimeout <= 0)
				{
					if(this.UseDynamicCommandTimeOut)
					{
						myCommandTimeout = this.ConnectionTimeout * 5;
					}
					else
					{
						myCommandTimeout = this.CommandTimeout;
					}
				}

				if(!VerifyConnection()){return false;}

				try
				{
					transaction = myCNN.BeginTransaction();
					transBegan = true;
					int cmdCount = sqlStatements.Count;
					int x;
					// One command is reused for every statement, so the timeout and transaction
					// are set once, and only the text changes per pass.
					MySqlCommand cmd = myCNN.CreateCommand();
					cmd.Transaction = transaction;
					cmd.CommandTimeout = myCommandTimeout;

					for(x = 0; x < sqlStatements.Count;x++)
					{
						string sql = sqlStatements[x];
						cmd.CommandText = sql;
						cmd.CommandType = System.Data.CommandType.Text;
						this.FireTransactionEvent(x+1,sqlStatements.Count);
						if(this.IsError)
						{
							// CloseConnection clears errors, so the cancel error is copied before
							// the close and put back after it.
							HTException hte = LastException.Copy();
							this.RecordsAffectedByLastSQL = 0;
							transaction.Rollback();
							this.CloseConnection();
							LastException.SetException(hte);
							return false;
						}

						try
						{
							RecordsAffectedByLastSQL = cmd.ExecuteNonQuery();
						}
						catch(Exception ex)
						{
							// The error is set after CloseConnection for the same reason: setting
							// it first would be wiped by the close.
							RecordsAffectedByLastSQL = 0;
							try { transaction.Rollback(); } catch { }
							this.CloseConnection();
							LastException.SetException(ex.Message,"RunTransaction()",411033);
							return false;
						}
					}//Next x

					transaction.Commit();
					return true;
				}
				catch(Exception ex)
				{
					LastException.SetException(ex.Message,"RunTransaction()",115488);
					this.RecordsAffectedByLastSQL = 0;
					// Guards the case where BeginTransaction itself threw and there is nothing to
					// roll back. This path leaves the connection open.
					if(transBegan)
					{
						try { transaction.Rollback(); } catch { }
					}
					return false;
				}
			}//Run Transaction

			public bool ExecuteSQL(string strSQL)
			{
				try
				{
					this.ClearErrors();
					RecordsAffectedByLastSQL = 0;
					if(! this.IsConnected )
					{
						if(!VerifyConnection()){return false;}
					}

					MySqlCommand cmd = myCNN.CreateCommand();
					cmd.Connection = myCNN;
					cmd.CommandText = strSQL;
					cmd.CommandType = System.Data.CommandType.Text;

					cmd.CommandTimeout = ConnectionTimeout;

					try
					{
						RecordsAffectedByLastSQL = cmd.ExecuteNonQuery();
					}
					catch(Exception ex)
					{
						this.CloseConnection(); 	
						LastException.SetException(ex.Message,"ExecuteSQL()",51011);
						return false;
					}

					return true;
				}
				catch(Exception ex)
				{
					this.CloseConnection(); //Just do this to be safe. 
					LastException.SetException(ex.Message,"ExecuteSQL()",51001);
					return false;
				}
			}//Execute SQL

			public DataTable OpenSQLDataTable(string strSQL, string OptionalTableName = "", bool fillSchema = false)
			{
				DataSet oDS = this.OpenSQLQuery(strSQL, OptionalTableName, fillSchema);

				// A failed query returns a DataSet with no tables, so callers get an empty table
				// here instead of an index error.
				if(oDS.Tables.Count == 0)
				{
					return new DataTable();
				}

				return oDS.Tables[0];

			}//Open SQLData Table

			public DataTable OpenSQLDataTable(HSQLQueryItem QueryItem,  bool fillSchema = false)
			{
				DataSet oDS = this.OpenSQLQuery(QueryItem, fillSchema);

				if(oDS.Tables.Count == 0)
				{
					return new DataTable();
				}

				return oDS.Tables[0];

			}//Open SQLData Table

			public DataSet OpenSQLQuery(HSQLQueryItem QueryItem, bool fillSchema = false)
			{
				return OpenSQLQuery( QueryItem.SQLString, QueryItem.TableName, fillSchema);
			}
			

			/// <summary>
			/// Runs each item as its own query and copies its table into one set. The first error
			/// empties the set, and the set is returned with the error left in LastException.
			/// </summary>
			internal DataSet OpenSQLQueriesOLD(List<HSQLQueryItem> QueryItems, bool fillSchema = false)
			{
				///Opens multiple tables and places them in a dataset.
				try
				{
					this.ClearErrors();
					DataSet oRetData = new DataSet("UltraPortSQLSchema");
					if(!VerifyConnection()){return oRetData;}

					for(int x = 0; x < QueryItems.Count();x++)
					{
						DataTable dt = this.OpenSQLDataTable(QueryItems[x],fillSchema);
						if(IsError)
						{
							oRetData.Clear();
							return oRetData;
						}

						oRetData.Tables.Add(dt.Copy());
					}

					return oRetData;
				}
				catch(Exception ex)
				{
					LastException.SetException(ex.Message,"OpenSQLQueries()",100495);
					return new DataSet();
				}
			}//Open SQL Queries


			/// <summary>
			/// All queries are joined with newlines and sent as one batch, so each must be a
			/// complete statement. One empty table per item is added first, named from TableName,
			/// in the order of the list.
			/// </summary>
			public DataSet OpenSQLQueries(List<HSQLQueryItem> queryItems, bool fillSchema = false)
			{
				///Opens multiple tables and places them in a dataset.
				///SubQueries are likely to fail. make Sure each sql is complete. 
				///Use the fillschema option to capture nullable attributes for each table only if using a LEFT JOIN to prevent errors
				///in reading a null field
				try
				{
					this.ClearErrors();

					if(!VerifyConnection()){return new DataSet();}
					DataSet oRetData = new DataSet("UltraPortSQLSchema");

					StringBuilder sb = new StringBuilder("");
					for(int x = 0; x < queryItems.Count;x++)
					{
						sb.Append(queryItems[x].SQLString + Environment.NewLine);
					}

					MySqlDataAdapter oAdp = new MySqlDataAdapter(sb.ToString(),myCNN);
					for(int x = 0; x < queryItems.Count;x++)
					{
						string tbName = queryItems[x].TableName;
						DataTable dt = new DataTable(tbName);
						oRetData.Tables.Add(dt);
						oAdp.TableMappings.Add(x == 0 ? "Table" : "Table" + x.ToString(), dt.TableName);
					}

					// FillSchema runs the batch an extra time to read column rules such as
					// nullability, so this option costs an extra round trip.
					if(fillSchema)
					{
						oAdp.FillSchema(oRetData, SchemaType.Mapped);
					}

					
					oAdp.Fill(oRetData);

					return  oRetData;
				}
				catch(Exception ex)
				{
					LastException.SetException(ex.Message,"OpenSQLQueries()",342109);
					return new DataSet("UltraPortSQLSchema");
				}
			}//Open SQL Queries


		public DataSet OpenSQLQuery(string strSQL, string OptionalTableName = "",  bool fillSchema = false)
		{

			try
			{
				this.ClearErrors();
				string sTableName = OptionalTableName.Trim(); 
				// An empty or blank name falls back to "Table1".
				if(sTableName.Length == 0){sTableName = "Table1";}

				if(! VerifyConnection()){return new DataSet();}
			
					DataSet oRet = new DataSet("UltraPortSQLSchema");
					MySqlDataAdapter oAdp = new MySqlDataAdapter(strSQL,myCNN);
					// Without schema, Fill creates and names the table. With schema, the table is
					// made and given its schema first so that nullable columns are known before
					// rows load.
					if(!fillSchema)
					{
						oAdp.Fill(oRet, sTableName);
						return oRet;
					}
					
					DataTable dt = new DataTable(sTableName);
					oRet.Tables.Add(dt);
					oAdp.FillSchema(dt, SchemaType.Source);
					oAdp.Fill(oRet, sTableName);
					return oRet;
			}
			catch(Exception ex)
			{
				LastException.SetException(ex.Message,"OpenSQLQuery()",331009);
				return new DataSet();
			}
		}

		public string DBString(object dataColumnValue)
		{
			return oVB.StringFromDB(dataColumnValue);
		}
	}//end class SQLServer Connector

	public class HSQLQueryItem
	{
		public string SQLString { get; private set; }
		public string TableName { get; private set; }
		public HSQLQueryItem(string strSQL,string strTableName)
		{
			this.SQLString = strSQL;
			TableName = strTableName;
		}
	}

    /// <summary>
	/// Logs 
	/// </summary>
	public class HTProcessLog
	{
		/// <summary>
		/// Array List of LogItems Stored. 
		/// </summary>
		public List<HTProcessLogItem> LogItems { get; internal set; } = new List<HTProcessLogItem>();

		/// <summary>
		/// The size in bytes. Includes hard attributes and soft attributes (the value)
		/// </summary>
		public int Size { get; private set; }
		/// <summary>
		/// Maximum item count before roll over if roll over is true, or no more logging can be performed
		/// </summary>
		public int MaxItems { get; private set; }

		public bool RollOverOnMaxItems { get; internal set; } = true;

		/// <summary>
		/// The number of rollovers.
		/// </summary>
		public int RollOverCount { get; private set; } = 0;

		
		/// <summary>
		/// Include The Dates When Converting this object to a string.
		/// </summary>
		public bool IncludeDatesInToString {get;set;} = true;
		public bool IncludeNewLineInToString {get;set;} = true; 
		public string DateTimeFormatString{get;set;} = "";

		/// <summary>
		/// Fewer than 100 items is raised to 100, e.g. 50 becomes 100.
		/// </summary>
		public HTProcessLog(int maxItems = 20000, bool rollOverOnMaxitems = true)
		{
			if(maxItems < 100)
			{
				MaxItems = 100;  //Don't allow less than 100. Default is 20000
			}
			else
			{
				MaxItems = maxItems;
			}

			RollOverOnMaxItems = rollOverOnMaxitems;
		}

		/// <summary>
		/// Clears the processLog. Resets the Size to ZERO.
		/// </summary>
		public void Clear(bool resetRollOverCount = true)
		{
			Size = 0;
			LogItems.Clear();

			if(resetRollOverCount)
			{
				RollOverCount = 0;
			}
		}

		/// <summary>
		/// Takes a string and places it in the Process Log  
    /// </summary>    
		/// <param name="value"></param>
		public void Add(string value)
		{
			// At the limit a rollover drops every stored item, not just the oldest, and keeps
			// counting rollovers. With rollover off, new entries are ignored.
			if(Count() >= MaxItems)
			{
				if(this.RollOverOnMaxItems)
				{
					this.RollOverCount +=1;
					this.Clear(false);  //We rolled over - don't reset rollover count, just clear the actual data.
				}
				else
				{
					return;	//Can't add anymore.
				}
			}
			HTProcessLogItem clsPL = new HTProcessLogItem(value);
			LogItems.Add(clsPL);
			// Each item counts as 8 plus its character length, e.g. "abc" adds 11. Clear resets
			// this to zero.
			Size = Size + 8 + value.Length;
		}


		/// <summary>
		/// Takes a string and places it in the Process Log  
    /// </summary>    
		/// <param name="value"></param>
		internal void Add(HTProcessLogItem value)
		{
			if(Count() >= MaxItems)
			{
				if(this.RollOverOnMaxItems)
				{
					this.RollOverCount +=1;
					this.Clear(false);  //We rolled over - don't reset rollover count, just clear the acutal data.
				}
				else
				{
					return;	//Can't add anymore.
				}
			}
			// A new item is stored with the original timestamp, so the source log is not shared.
			HTProcessLogItem clsPL = new HTProcessLogItem(value.Value, value.LoggedAt);
			LogItems.Add(clsPL);
			Size = Size + 8 + clsPL.Value.Length;
		}

		
		/// <summary>
		/// Takes a process log and adds all of it to this log object.
		/// </summary>
		/// <param name="processLog"></param>
		public void Add(HTProcessLog processLog)
		{
			try
			{
				// The count is read once. Failures stop the copy silently, and items already added
				// stay.
				int x, nmItems = processLog.Count();
				for(x =0; x < nmItems;x++)
				{
					HTProcessLogItem cLog = processLog.LogItems[x];
					this.Add(cLog);
				}
			}
			catch
			{
			}
		}
		/// <summary>
		/// Converts the process log to a string. The format depends on the bools and the format string set to this object.
		/// </summary>
		/// <returns></returns>
		public override string ToString()
		{
			try
			{
				StringBuilder sb = new StringBuilder("");
				string eol;
				if(IncludeNewLineInToString)
				{
					eol = Environment.NewLine;
				}
				else
				{
					eol = "";
				}



				for(int x = 0; x < LogItems.Count;x++)
				{
					HTProcessLogItem clsPL = LogItems[x];
					if(IncludeDatesInToString)
					{
						string fs = DateTimeFormatString;
						string sDt = ""; 
						if(fs.Length == 0)
						{
							// Empty format falls back to 12-hour time with milliseconds.
							fs = "hh:mm:ss.fff tt";
						}

						try
						{
							sDt = clsPL.LoggedAt.ToString(fs); //Format string can be changed per user.
						}
						catch
						{
							// A bad user format throws here, and the fallback format is used for
							// that item instead.
							fs = "hh:mm:ss.fff tt";
							sDt = clsPL.LoggedAt.ToString(fs);//Use Fallback since it's most likely a user error of some type with the datetime format.
						}
						// Each line holds the formatted time, then the long time string, then the
						// value.
						sb.Append(sDt + " " + clsPL.LoggedAt.ToLongTimeString() + " - "  + clsPL.Value + eol);
					}
					else
					{
						sb.Append(clsPL.Value + eol);
					}
				}
				return sb.ToString();
			}
			catch
			{
				return "";
			}
		}
		/// <summary>
		/// Returns the actual number of logged items.
		/// <para>This compares to ToString() which joins and converts it to a string</para>
		/// </summary>
		/// <returns></returns>
		public int Count()
		{
			return LogItems.Count;
		}
	}//End HTProcessLog

	/// <summary>
	/// Wraps a string, adding the time it was logged.
  /// </summary>     
	public class HTProcessLogItem 
	{
	
		public string Value {get;set;}
		public DateTime LoggedAt  {get;set;}
		public HTProcessLogItem(string value)
		{
			Value = value;
			// Stamped with local time when created.
			LoggedAt = DateTime.Now;
		}

		internal HTProcessLogItem(string value, DateTime loggedAt)
		{ 
			Value = value;
			LoggedAt = loggedAt;
		}
		public HTProcessLogItem Copy()
		{
			return new HTProcessLogItem(Value,LoggedAt);
		}
	}//End HTProcessLogItem
} //end Namespace
