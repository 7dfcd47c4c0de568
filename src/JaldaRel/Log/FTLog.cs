using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using JaldaRel.Log;
using Redemption;

namespace JaldaRel.Log
{
    /// <summary>
    /// Static logger shared by the whole process; every write goes through
    /// System.Diagnostics.Trace.Listeners looked up by name, so nothing is written until a
    /// Configure call has added the matching listener.
    /// </summary>
    public static class FTLog
    {
        /// <summary>
        /// Represents the method that has no parameters and returns a debug message
        /// </summary>
        public delegate string debugStringGenerator();

        /// <summary>La ruta en que se encuentran los archivos de .log para esta aplicación</summary>
        public static string LogFolder { get; set; }
        /// <summary>Indica si se configuró el log de depuración</summary>
        public static bool DebugEnabled { get; set; }
        /// <summary>Contiene la dirección local del archivo de log</summary>
        public static string LocalLogFile { get; private set; }
        /// <summary>Contiene la versión actual de la aplicación</summary>
        public static string AssemblyVersion
        {
            get
            {
                Assembly assembly = Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly();
                var version = assembly.GetName().Version;
                // Minor is padded to two digits and Build to four, so version 3.5.12 is written as
                // "3.05.0012".
                return string.Format("{0}.{1:00}.{2:0000}", version.Major, version.Minor, version.Build);
            }
        }
        /// <summary>Contiene el formato de fecha y hora que se escribe en cada línea</summary>
        public static string dateTimeFormat = "yyyy-MM-dd HH:mm:ss";
        /// <summary>Nombre de la aplicación, usado en el nombre de los archivos de log</summary>
        private static string appName;
        /// <summary>Cantidad de errores registrados.</summary>
        public static int ErrorCount = 0;

        /// <summary>Contador de errores; se reinicia al llegar al valor crítico.</summary>
        public static int ConsecutiveErrCount = 0;

        /// <summary>Último mensaje de error generado.</summary>
        private static string LastErrorMessage = string.Empty;

        /// <summary>Indica si se llegó al valor crítico de errores consecutivos.</summary>
        public static bool ConsecutiveErrCountReached = false;

        /// <summary>
        /// Declared here but nothing in this class raises it; callers poll
        /// ConsecutiveErrCountReached instead.
        /// </summary>
        public delegate void ConsecutiveErrLimitReachedDlg();

        /// <summary>Función de configuración. Solo lleva al log local.</summary>
        public static void Configure(string rootPath, string appname, int TruncateWhenExceed, int TruncateLogsTo)
        {
            // Any failure while creating the folder or listener is swallowed, leaving logging with
            // whatever listeners already existed.
            try
            {
                appName = appname;
                LogFolder = rootPath;

                //Creates FT_Logs folder if not exists
                if (!Directory.Exists(LogFolder))
                {
                    Directory.CreateDirectory(LogFolder);
                }

                //creates local .log file path
                LocalLogFile = Path.Combine(rootPath, appname + "_" + Environment.UserName + "_" + Environment.MachineName + ".log");

                //Tries to get existing default listener for "System.Diagnostics.Trace" functions.
                System.Diagnostics.TraceListener DefLog = System.Diagnostics.Trace.Listeners[ListenerNames.DefaultListener.ToString()];
                // Unlike the server overload, this one always recreates the listener, even when
                // the file name is unchanged.
                if (DefLog != null)//if default listener exists we remove it
                {
                    DefLog.Flush();
                    DefLog.Close();
                    System.Diagnostics.Trace.Listeners.Remove(DefLog);
                    DefLog = CreateLocalTraceListener(ListenerNames.DefaultListener.ToString(), LocalLogFile, TruncateWhenExceed, TruncateLogsTo);
                    System.Diagnostics.Trace.Listeners.Add(DefLog);
                }
                else //that one for the first time configured
                {
                    DefLog = CreateLocalTraceListener(ListenerNames.DefaultListener.ToString(), LocalLogFile, TruncateWhenExceed, TruncateLogsTo);
                    System.Diagnostics.Trace.Listeners.Add(DefLog);
                }
            }
            catch (Exception)
            {//If it's not able to configure the log system, the error will be just ignored
            }
        }

        /// <summary>Función de configuración. Lleva al log tanto local como también al del servidor.</summary>
        public static void Configure(string rootPath, string serverPath, string ApplicationName, string profileName, int TruncateWhenExceed, int TruncateLogsTo)
        {
            // Failures are swallowed, so a bad server path never stops the local log from being
            // configured.
            try
            {
                //This two are used always whether the Configure function was called previously or not
                appName = ApplicationName;
                LogFolder = rootPath;

                //Creates FT_Logs folder if not exists
                if (!Directory.Exists(LogFolder))
                {
                    Directory.CreateDirectory(LogFolder);
                }

                //creates local .log file path
                LocalLogFile = Path.Combine(rootPath, appName + "_" + Environment.UserName + "_" + Environment.MachineName + ".log");

                //Tries to get existing default listener for "System.Diagnostics.Trace" functions.
                System.Diagnostics.TraceListener DefLog = System.Diagnostics.Trace.Listeners[ListenerNames.DefaultListener.ToString()];
                if (DefLog != null)//if default listener exists we remove and create it again only if the log file name has changed
                {
                    // The cast assumes every listener under this name is a DefaultTraceListener;
                    // both factory methods only return that type or a subclass.
                    if (((DefaultTraceListener)DefLog).LogFileName != LocalLogFile)
                    {
                        DefLog.Flush();
                        DefLog.Close();
                        System.Diagnostics.Trace.Listeners.Remove(DefLog);

                        DefLog = CreateLocalTraceListener(ListenerNames.DefaultListener.ToString(), LocalLogFile, TruncateWhenExceed, TruncateLogsTo);
                        System.Diagnostics.Trace.Listeners.Add(DefLog);
                    }
                }
                else //that one for the first time configured
                {
                    DefLog = CreateLocalTraceListener(ListenerNames.DefaultListener.ToString(), LocalLogFile, TruncateWhenExceed, TruncateLogsTo);
                    System.Diagnostics.Trace.Listeners.Add(DefLog);
                }
                // The server listener is configured after the local one so an error here cannot
                // leave the local log unset.
                FTLog.ConfigureServerListener(serverPath, appName, profileName, TruncateWhenExceed, TruncateLogsTo);
            }
            catch (Exception)
            {//If it's not able to configure the log system, the error will be just ignored
            }
        }

        /// <summary> 
        /// Create local DefaultTraceListeners configured for checking length.
        /// </summary> 
        private static System.Diagnostics.DefaultTraceListener CreateLocalTraceListener(string name, string fileName, int TruncateWhenExceed, int TruncateLogsTo)
        {
            // A limit of zero or less turns off size checking and yields a plain
            // DefaultTraceListener.
            if (TruncateWhenExceed > 0)
            {
                return new CheckSizeTraceListener(name, fileName, TruncateWhenExceed, TruncateLogsTo);
            }
            else
            {
                return new DefaultTraceListener { Name = name, LogFileName = fileName };
            }
        }

        /// <summary> 
        /// Function to configure a log in a server.
        /// </summary> 
        public static void ConfigureServerListener(string serverPath, string applicationName, string profileName, int TruncateWhenExceed, int TruncateLogsTo)
        {
            //Here, only if the Configure function is never called
            //This happens just if the developer never calls Configure FTLog functions in his application
            appName = applicationName;
            // A null or empty server path means no server log; this returns quietly without adding
            // a listener.
            if (!string.IsNullOrEmpty(serverPath))
            {
                string logFileName = Path.Combine(serverPath, appName + "_" + Environment.UserName + "_" + Environment.MachineName + ".log");
                if (!string.IsNullOrEmpty(profileName))
                {
                    // The profile name goes before ".log" and is cut so the path stays under 254
                    // characters; with a 240-character path only the first 14 characters of the
                    // profile are kept.
                    logFileName = logFileName.Insert(logFileName.Length - 4, "_" + (254 - logFileName.Length > profileName.Length ? profileName : profileName.Substring(0, 254 - logFileName.Length)));
                }

                try
                {
                    // Each profile has its own listener, named "ServerListener" plus the profile
                    // name, so several profiles can log at the same time.
                    System.Diagnostics.TraceListener ServerTraceListener = System.Diagnostics.Trace.Listeners[ListenerNames.ServerListener.ToString() + profileName];
                    //If the listener exists, we delete it and create a new one with the new file name, useful when user credentials change during a session.
                    if (ServerTraceListener != null)
                    {
                        //if there is a change in the log filename we remove and create the listener
                        if (((DefaultTraceListener)ServerTraceListener).LogFileName != logFileName)
                        {
                            ServerTraceListener.Flush();
                            ServerTraceListener.Close();
                            System.Diagnostics.Trace.Listeners.Remove(ServerTraceListener);
                            //After deleting a new on will be created with the new file name
                            System.Diagnostics.Trace.Listeners.Add(CreateServerTraceListener(logFileName, profileName, TruncateWhenExceed, TruncateLogsTo));
                        }
                    }
                    else
                    {
                        System.Diagnostics.Trace.Listeners.Add(CreateServerTraceListener(logFileName, profileName, TruncateWhenExceed, TruncateLogsTo));
                    }
                }
                catch (Exception)
                {
                    //ignore exception and continue without internet log.
                }
            }
        }

        /// <summary>
        /// The listener name must match the "ServerListener"+profile lookup used by the Server*
        /// methods, or they will not find it.
        /// </summary>
        private static System.Diagnostics.DefaultTraceListener CreateServerTraceListener(string fileName, string profileName, int TruncateWhenExceed, int TruncateLogsTo)
        {
            if (TruncateWhenExceed > 0)
            {
                return new CheckSizeTraceListener(ListenerNames.ServerListener + profileName, fileName, TruncateWhenExceed, TruncateLogsTo);
            }
            else
            {
                return new DefaultTraceListener { Name = ListenerNames.ServerListener + profileName, LogFileName = fileName };
            }
        }

        /// <summary> 
        /// Appends the description and stack trace of an exception and its inner exceptions to the error text.
        /// </summary> 
        private static void GetExceptionBody(Exception ex, ref string errorText)
        {
            try
            {
                if (ex != null)
                {
                    string stackStr = string.Empty;
                    // Passing true asks for file and line info; without PDB files the file is null
                    // and the line is 0.
                    StackFrame[] stackFrames = new StackTrace(ex, true).GetFrames();
                    if (stackFrames != null)
                    {
                        foreach (StackFrame frame in stackFrames)
                        {
                            stackStr += string.Format("[File: {0}] - [Method: {1}] - [Line: {2}]", frame.GetFileName(), frame.GetMethod(), frame.GetFileLineNumber()) + Environment.NewLine;
                        }
                    }
                    // Inner exceptions are appended first, so the innermost cause comes before the
                    // outer exception in the text.
                    GetExceptionBody(ex.InnerException, ref errorText);
                    errorText += string.Format("{0}    Exception type: {1}{0}    Description: {2}{0}    StackTrace: {3}", Environment.NewLine, ex.GetType(), ex.Message, stackStr);
                }
            }
            catch { }
        }

        /// <summary> 
        /// Logea los errores presentados.
        /// </summary> 
        public static void Error(Exception ex)
        {
            Log(string.Empty, ex, LogType.Error);
        }

        /// <summary> 
        /// Logea los errores presentados.
        /// </summary> 
        public static void Error(string message, Exception ex)
        {
            Log(message, ex, LogType.Error);
        }

        /// <summary> 
        /// Logea los errores presentados en la función especifica, de haberse presentado.
        /// </summary> 
        public static void Error(string message)
        {
            Log(message, LogType.Error);
        }

        /// <summary> 
        /// Logea información del sistema
        /// </summary> 
        public static void Information(string message)
        {
            Log(message, LogType.Information);
        }

        /// <summary> 
        /// Logea exception y un mensaje
        /// </summary> 
        public static void Information(string message, Exception ex)
        {
            Log(message, ex, LogType.Information);
        }

        /// <summary> 
        /// Logea información del sistema
        /// </summary> 
        public static void Information(Exception ex)
        {
            Log(string.Empty, ex, LogType.Information);
        }

        /// <summary> 
        /// Logea mensajes de debug.
        /// </summary> 
        public static void Debug(string message)
        {
            Log(message, LogType.Debug);
        }

        /// <summary> 
        /// Logea mensajes de debug, o de error cuando logAsError es verdadero.
        /// </summary> 
        public static void Debug(string message, bool logAsError)
        {
            Log(message, logAsError ? LogType.Error : LogType.Debug);
        }

        /// <summary> 
        /// Logea cosas de debug, se usa con delegados
        /// evita ocupar espacio y procesar la string que debe imprimirse, al momento de imprimirse
        /// nos permite que la misma string sera utilizada para diferentes logs (de informacion o de debug)
        /// </summary> 
        public static void Debug(debugStringGenerator action)
        {
            // Exceptions from the caller's generator are swallowed, so a failing debug message
            // never breaks the caller.
            try
            {
                Log(action(), LogType.Debug);
            }
            catch (Exception)
            {
                //swallow exception, if ocurrs within the Evaluate
            }
        }

        /// <summary> 
        /// Logea excepcion, si el mensaje no esta vacio muestra el mensaje también.
        /// </summary> 
        public static void Debug(string message, Exception ex)
        {
            Log(message, ex, LogType.Debug);
        }

        /// <summary> 
        /// Logea excepcion
        /// </summary> 
        public static void Debug(Exception ex)
        {
            Log(string.Empty, ex, LogType.Debug);
        }

        /// <summary> 
        /// Función principal de llamadas para el sistema de logeo.
        /// </summary> 
        private static void Log(string message, Exception ex, int logType)
        {
            // Frame 2 skips this method and the public Error/Information/Debug wrapper, giving the
            // caller's frame; calling Log from any other depth logs the wrong assembly.
            StackFrame calling = new StackFrame(2, true);
            string Assemblyname = calling.GetMethod().Module.Assembly.GetName().Name;

            switch (logType)
            {
                case LogType.Error:
                    Error(message, ex, Assemblyname);
                    // Every 50th error sets ConsecutiveErrCountReached and restarts the count; the
                    // next error clears the flag, so it stays true for only one call.
                    ConsecutiveErrCount++;//contador de errores consecutivos
                    // For exceptions the exception text is kept rather than the caller's message.
                    LastErrorMessage = ex != null ? ex.Message : message;
                    if (ConsecutiveErrCount >= 50)
                    {
                        ConsecutiveErrCountReached = true;
                        ConsecutiveErrCount = 0;
                    }
                    else
                    {
                        ConsecutiveErrCountReached = false;
                    }
                    break;
                case LogType.Information:
                    Information(message, ex, Assemblyname);
                    break;
                case LogType.Debug:
                    Debug(message, ex, Assemblyname);
                    break;
                default:
                    Information(message, ex, Assemblyname);
                    break;
            }

        }

        /// <summary> 
        /// Función principal de llamadas para el sistema de logeo.
        /// </summary> 
        private static void Log(string message, int logType)
        {
            // The same two-frame depth rule applies as in the other Log overload.
            StackFrame calling = new StackFrame(2, true);
            string callingStackFrame = calling.GetMethod().ToString();
            string FileName = Path.GetFileName(calling.GetFileName());
            int LineNumber = calling.GetFileLineNumber();
            string Assemblyname = calling.GetMethod().Module.Assembly.GetName().Name;

            var source = calling.GetMethod();
            switch (logType)
            {
                case LogType.Error:
                    Error(message, source.ReflectedType.Name, source.Name, FileName, LineNumber, Assemblyname);
                    ConsecutiveErrCount++;//contador de errores consecutivos
                    LastErrorMessage = message;
                    if (ConsecutiveErrCount >= 50)
                    {
                        ConsecutiveErrCountReached = true;
                        ConsecutiveErrCount = 0;
                    }
                    else
                    {
                        ConsecutiveErrCountReached = false;
                    }
                    break;
                case LogType.Information:
                    // Information lines carry only class and method, not file, line or assembly.
                    Information(message, source.ReflectedType.Name, source.Name);
                    break;
                case LogType.Debug:
                    Debug(message, source.ReflectedType.Name, callingStackFrame, FileName, LineNumber, Assemblyname);
                    break;
                default:
                    Information(message, source.ReflectedType.Name, source.Name);
                    break;
            }
        }

        /// <summary> 
        /// Función principal de llamadas para el sistema de logeo.
        /// </summary> 
        private static void Log(string message, int line, int logType)
        {
            // Frame 2 is the caller of the public Error(string, int) only while that wrapper calls
            // this method directly.
            StackTrace st = new StackTrace();
            StackFrame sf = st.GetFrame(2);
            MethodBase source = sf.GetMethod();

            if (logType == LogType.Error)
            {
                // This path skips the consecutive-error count and LastErrorMessage; it only raises
                // ErrorCount.
                Error(message, source.ReflectedType.Name, source.Name, line);
                return;
            }
            Information(message, source.ReflectedType.Name, source.Name);
        }

        /// <summary> 
        /// Función que logea los errores presentados
        /// </summary> 
        private static void Error(string errMessage, string className, string methodName)
        {
            try
            {
                // ErrorCount is counted even when no listener exists and nothing is written.
                ErrorCount++;
                System.Diagnostics.TraceListener log = System.Diagnostics.Trace.Listeners[ListenerNames.DefaultListener.ToString()];
                if (log != null)
                {
                    log.WriteLine(string.Format("Error: {0}: {1}: {2} Method: {3}.{4}.", DateTime.Now.ToString(dateTimeFormat), AssemblyVersion,
                        errMessage, className, methodName));
                    log.Flush();
                }
            }
            catch { }
        }

        /// <summary> 
        /// Función que logea los errores presentados
        /// </summary> 
        private static void Error(string message, string className, string methodName, string fileName, int lineNumber, string assemblyName)
        {
            try
            {
                ErrorCount++;
                System.Diagnostics.TraceListener log = System.Diagnostics.Trace.Listeners[ListenerNames.DefaultListener.ToString()];
                if (log != null)
                {
                    log.WriteLine(string.Format("Error: {0}: {1}: {2} {3} Method: {4}.{5} in {6} at {7}", DateTime.Now.ToString(dateTimeFormat), AssemblyVersion,
                        assemblyName, message, className, methodName, fileName, lineNumber));
                    log.Flush();
                }

                // Errors are also copied to the debug log when ConfigureDebug has added it.
                log = System.Diagnostics.Trace.Listeners[ListenerNames.DebugListener.ToString()];
                if (log != null)
                {
                    log.WriteLine(string.Format("Error: {0}: {1}: {2} {3} Method: {4}.{5} in {6} at {7}", DateTime.Now.ToString(dateTimeFormat), AssemblyVersion,
                        assemblyName, message, className, methodName, fileName, lineNumber));
                    log.Flush();
                }
            }
            catch { }
        }

        /// <summary> 
        /// Función que logea los errores presentados
        /// </summary> 
        private static void Error(string message, Exception ex, string assemblyName)
        {
            try
            {
                ErrorCount++;
                System.Diagnostics.TraceListener log = System.Diagnostics.Trace.Listeners[ListenerNames.DefaultListener.ToString()];

                string errText = string.Format("Error: {0}: {1}: {2} {3}", DateTime.Now.ToString(dateTimeFormat), AssemblyVersion,
                    assemblyName, message);
                // The exception body is built before the null check so both listeners get the same
                // text.
                GetExceptionBody(ex, ref errText);

                if (log != null)
                {
                    log.WriteLine(errText);
                    log.Flush();
                }

                log = System.Diagnostics.Trace.Listeners[ListenerNames.DebugListener.ToString()];
                if (log != null)
                {
                    log.WriteLine(errText);
                    log.Flush();
                }
            }
            catch { }
        }

        /// <summary> 
        /// Función que logea los errores presentados
        /// </summary> 
        private static void Error(string errMessage, string className, string methodName, int line)
        {
            try
            {
                ErrorCount++;
                System.Diagnostics.TraceListener log = System.Diagnostics.Trace.Listeners[ListenerNames.DefaultListener.ToString()];
                if (log != null)
                {
                    log.WriteLine(string.Format("Error: {0}: {1}: {2} Method: {3}.{4}. Line: {5}", DateTime.Now.ToString(dateTimeFormat), AssemblyVersion,
                        errMessage, className, methodName, line));
                    log.Flush();
                }
            }
            catch { }
        }

        /// <summary> 
        /// Función que logea cosas de debug
        /// </summary> 
        private static void Debug(string message, string className, string methodName, string fileName, int lineNumber, string assemblyName)
        {
            try
            {
                // Debug messages go only to the debug listener; without ConfigureDebug they are
                // dropped.
                System.Diagnostics.TraceListener log = System.Diagnostics.Trace.Listeners[ListenerNames.DebugListener.ToString()];
                if (log != null)
                {
                    log.WriteLine(string.Format("Debug: {0}: {1}: {2} {3} Method: {4}.{5} in {6} at {7}", DateTime.Now.ToString(dateTimeFormat), AssemblyVersion,
                        assemblyName, message, className, methodName, fileName, lineNumber));
                    log.Flush();
                }
            }
            catch { }
        }

        /// <summary> 
        /// Función que logea cosas de debug
        /// </summary> 
        private static void Debug(string message, Exception ex, string assemblyName)
        {
            try
            {
                System.Diagnostics.TraceListener log = System.Diagnostics.Trace.Listeners[ListenerNames.DebugListener.ToString()];
                string errText = string.Format("Debug: {0}: {1}: {2} {3}", DateTime.Now.ToString(dateTimeFormat), AssemblyVersion,
                       assemblyName, message);
                GetExceptionBody(ex, ref errText);
                if (log != null)
                {
                    log.WriteLine(errText);
                    log.Flush();
                }
            }
            catch { }
        }

        /// <summary> 
        /// Logea los errores presentados en la función especifica, de haberse presentado.
        /// </summary> 
        /// <param name="errorLine">El número de línea desde donde se llama la función</param>
        public static void Error(string message, int errorLine)
        {
            Log(message, errorLine, LogType.Error);
        }

        /// <summary> 
        /// Logea la información general del sistema.
        /// </summary> 
        private static void Information(string errMessage, string className, string methodName)
        {
            try
            {
                System.Diagnostics.TraceListener log = System.Diagnostics.Trace.Listeners[ListenerNames.DefaultListener.ToString()];
                if (log != null)
                {
                    log.WriteLine(string.Format("Information: {0}: {1}: {2} Method: {3}.{4}.", DateTime.Now.ToString(dateTimeFormat), AssemblyVersion,
                        errMessage, className, methodName));
                    log.Flush();
                }

                //Information can also be Debug purpose
                log = System.Diagnostics.Trace.Listeners[ListenerNames.DebugListener.ToString()];
                // Information is copied to the debug log as well, so that file holds every level.
                if (log != null)
                {
                    log.WriteLine(string.Format("Information: {0}: {1}: {2} Method: {3}.{4}.", DateTime.Now.ToString(dateTimeFormat), AssemblyVersion,
                        errMessage, className, methodName));
                    log.Flush();
                }
            }
            catch { }
        }

        /// <summary> 
        /// Logea la información junto con la excepción, si existe.
        /// </summary> 
        private static void Information(string message, Exception ex, string assemblyName)
        {
            try
            {
                System.Diagnostics.TraceListener log = System.Diagnostics.Trace.Listeners[ListenerNames.DefaultListener.ToString()];

                string errText = string.Format("Information: {0}: {1}: {2} {3}", DateTime.Now.ToString(dateTimeFormat), AssemblyVersion,
                       assemblyName, message);
                GetExceptionBody(ex, ref errText);
                if (log != null)
                {
                    log.WriteLine(errText);
                    log.Flush();
                }

                //Information can also be Debug purpose
                log = System.Diagnostics.Trace.Listeners[ListenerNames.DebugListener.ToString()];
                if (log != null)
                {
                    log.WriteLine(errText);
                    log.Flush();
                }
            }
            catch { }
        }

        /// <summary> 
        /// Logea la información a nivel de log en servidor.
        /// </summary> 
        public static void ServerInformation(string message, string serverPath, string profileName, int TruncateLogsWhenExceed, int TruncateLogsTo)
        {
            message = "Info:\t" + message;

            System.Diagnostics.TraceListener log = System.Diagnostics.Trace.Listeners[ListenerNames.DefaultListener.ToString()];
            if (log != null)
            {
                log.WriteLine(string.Format("Server log: {0}: {1}", DateTime.Now.ToString(dateTimeFormat), message));
                log.Flush();
            }

            // A null profile writes to every server listener; an empty string is treated as a
            // profile name.
            if (profileName != null)
            {
                // The server listener is created on first use, so callers need not call
                // ConfigureServerListener first.
                if (System.Diagnostics.Trace.Listeners[ListenerNames.ServerListener + profileName] == null)
                { ConfigureServerListener(serverPath, appName, profileName, TruncateLogsWhenExceed, TruncateLogsTo); }

                try
                {
                    System.Diagnostics.TraceListener serverLog = System.Diagnostics.Trace.Listeners[ListenerNames.ServerListener + profileName];
                    if (serverLog != null)
                    {
                        serverLog.WriteLine(string.Format("{0}\t{1}\t{2}", DateTime.Now.ToString(dateTimeFormat), AssemblyVersion, message));
                        serverLog.Flush();
                    }
                }
                catch
                {
                    //if an error ocurrs while trying to write to this listener, it may be closed due to some reason.
                    try
                    {
                        TraceListener serverTraceListener = System.Diagnostics.Trace.Listeners[ListenerNames.ServerListener + profileName];
                        if (serverTraceListener != null)
                        {
                            try
                            {
                                serverTraceListener.Flush();
                                serverTraceListener.Close();
                            }
                            catch (Exception) { }
                            try
                            {
                                serverTraceListener.Dispose();
                                System.Diagnostics.Trace.Listeners.Remove(serverTraceListener);
                            }
                            catch (Exception) { }
                        }
                        // The listener is rebuilt as ConfigureServerListener builds it, so it writes
                        // to the profile's log file in the server folder again.
                        ConfigureServerListener(serverPath, appName, profileName, TruncateLogsWhenExceed, TruncateLogsTo);
                        serverTraceListener = System.Diagnostics.Trace.Listeners[ListenerNames.ServerListener + profileName];
                        if (serverTraceListener != null)
                        {
                            serverTraceListener.WriteLine(string.Format("{0}\t{1}\t{2}", DateTime.Now.ToString(dateTimeFormat), AssemblyVersion, message));
                            serverTraceListener.Flush();
                        }
                    }
                    catch (Exception ex)
                    {
                        // Failures are logged to the local log only and are not thrown to the
                        // caller.
                        Error(ex);
                    }
                }
            }
            else
            {
                //if no profile name was passed as parameter, it is writen down in all the log files.
                foreach (TraceListener tl in System.Diagnostics.Trace.Listeners)
                {
                    // Matching by prefix finds every profile's server listener.
                    if (tl.Name.StartsWith(ListenerNames.ServerListener.ToString()))
                    {
                        tl.WriteLine(string.Format("{0}\t{1}\t{2}", DateTime.Now.ToString(dateTimeFormat), AssemblyVersion, message));
                        tl.Flush();
                    }
                }
            }
        }

        /// <summary> 
        /// Logea los errores presentados en la función especifica en el log de servidor, de haberse presentado.
        /// </summary> 
        public static void ServerError(string message, string serverPath, string profileName, int TruncateLogsWhenExceed, int TruncateLogsTo)
        {
            message = "Error:\t" + message;

            System.Diagnostics.TraceListener log = System.Diagnostics.Trace.Listeners[ListenerNames.DefaultListener.ToString()];
            if (log != null)
            {
                log.WriteLine(string.Format("Server log:\t{0}\t{1}", DateTime.Now.ToString(dateTimeFormat), message));
                log.Flush();
            }

            if (profileName != null)
            {
                TraceListener ServerTraceListener = System.Diagnostics.Trace.Listeners[ListenerNames.ServerListener + profileName];
                if (ServerTraceListener == null)
                {
                    ConfigureServerListener(serverPath, appName, profileName, TruncateLogsWhenExceed, TruncateLogsTo);
                    ServerTraceListener = System.Diagnostics.Trace.Listeners[ListenerNames.ServerListener + profileName];
                }
                if (ServerTraceListener != null)
                {
                    ServerTraceListener.WriteLine(string.Format("{0}\t{1}\t{2}", DateTime.Now.ToString(dateTimeFormat), AssemblyVersion, message));
                    ServerTraceListener.Flush();
                }
            }
            else
            {
                //if no profile name was passed as parameter, it is writen down in all the log files.
                foreach (TraceListener tl in System.Diagnostics.Trace.Listeners)
                {
                    if (tl.Name.StartsWith(ListenerNames.ServerListener.ToString()))
                    {
                        tl.WriteLine(string.Format("{0}\t{1}\t{2}", DateTime.Now.ToString(dateTimeFormat), AssemblyVersion, message));
                        tl.Flush();
                    }
                }
            }
        }

        /// <summary> 
        /// Logea una línea vacía.
        /// </summary> 
        public static void EmptyLine()
        {
            System.Diagnostics.TraceListener log = System.Diagnostics.Trace.Listeners[ListenerNames.DefaultListener.ToString()];
            if (log != null)
            {
                log.WriteLine("");
                log.Flush();
            }
        }

        /// <summary> 
        /// Logea una línea vacía en el archivo de log de servidor del perfil.
        /// </summary> 
        public static void EmptyLineServer(string serverPath, string profileName, int TruncateLogsWhenExceed, int TruncateLogsTo)
        {
            // With a null profile the lookup name is just "ServerListener".
            System.Diagnostics.TraceListener log = System.Diagnostics.Trace.Listeners[ListenerNames.ServerListener + profileName];
            if (log == null)
            {
                ConfigureServerListener(serverPath, appName, profileName, TruncateLogsWhenExceed, TruncateLogsTo);
                log = System.Diagnostics.Trace.Listeners[ListenerNames.ServerListener + profileName];
            }
            if (log != null)
            {
                log.WriteLine("");
                log.Flush();
            }
        }

        /// <summary>
        /// ToString of these values gives the listener names used as Trace.Listeners keys; renaming
        /// a member changes which listener is found.
        /// </summary>
        private enum ListenerNames
        {
            /// <summary>Default listener para funciones de Trace.</summary>
            DefaultListener,
            /// <summary>Listener de debug, solo si está configurado</summary>
            DebugListener,
            /// <summary>Prefijo para el listener de archivos de servidor</summary>
            ServerListener
        }

        /// <summary>
        /// These values are compared by number in the Log overloads; any other value falls to the
        /// Information branch.
        /// </summary>
        private static class LogType
        {
            public const int Error = 1;
            public const int Information = 2;
            public const int Debug = 3;
        }

        /// <summary> 
        /// Truncate logs in directory.
        /// </summary> 
        /// <param name="maxLength">in (KBytes)</param>
        public static void TruncateLogs(string path, long maxLength, long newLength)
        {
            try
            {
                // Only top-level *.log files are checked; the "_old.txt" backups are never
                // truncated.
                foreach (string file in Directory.GetFiles(path, "*.log", SearchOption.TopDirectoryOnly))
                {
                    try
                    { TruncateLogFile(file, maxLength, newLength); }
                    catch (Exception ex)
                    { Error(ex); }
                }
            }
            catch (Exception ex)
            {
                Error(ex);
            }
        }

        /// <summary> 
        /// Truncates log file if exceeds size.
        /// </summary> 
        /// <param name="maxLength">in KBytes</param>
        /// <param name="newLength">in KBytes</param>
        private static void TruncateLogFile(string path, long maxLength, long newLength)
        {
            // Both sizes are given in KB and turned into bytes here, so 1024 becomes 1,048,576.
            maxLength = maxLength * 1024;
            newLength = newLength * 1024;

            //maxLengt exceded, move current file into a backup file, and create a partial copy in the first one.
            //                       maxLength   |  newLength
            //first create will be   |-------------------|--|
            //after                  old archive        new log file
            if (System.IO.File.Exists(path))
            {
                System.IO.FileInfo logFile = new System.IO.FileInfo(path);
                if (logFile.Length > maxLength)
                {
                    LogLengthExceededAction(logFile, newLength);
                }
            }
        }

        /// <summary> 
        /// Moves full file into a backup file, and copies the last 'newLogLength' bytes into the existing file.
        /// </summary> 
        /// <param name="newLogLength">The length (in bytes) of the new file to create.</param>
        public static void LogLengthExceededAction(System.IO.FileInfo fileInfo, long newLogLength)
        {
            try
            {
                string fullName = fileInfo.FullName;
                // "C:\x\a.log" becomes "C:\x\a." and then "C:\x\a_old.txt"; one backup per log,
                // replaced on every truncation.
                string backupName = System.IO.Path.ChangeExtension(fullName, string.Empty);
                backupName = backupName.Substring(0, backupName.Length - 1) + "_old.txt";

                if (System.IO.File.Exists(backupName))
                {
                    // File.Copy without overwrite throws if the target exists, so the old backup
                    // is deleted first.
                    System.IO.File.Delete(backupName); //copy will fail if file exists                
                }
                System.IO.File.Copy(fullName, backupName);

                // The cast limits newLogLength to int range, and the buffer capacity is the tail
                // size to keep.
                using (MemoryStream ms = new MemoryStream((int)newLogLength))
                {
                    try
                    {
                        //Read part of the file
                        using (FileStream fs = fileInfo.Open(FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                        {
                            try
                            {
                                // A negative offset, when the file is shorter than the tail, makes
                                // Seek throw and the whole truncation is skipped.
                                fs.Seek((int)(fs.Length - ms.Capacity), SeekOrigin.Begin);

                                using (System.IO.StreamReader sr = new StreamReader(fs))
                                {
                                    try
                                    {
                                        //read the first line because it's important to discard partial line
                                        sr.ReadLine();

                                        //Takes the last ms.Capacity bytes into a MemoryStream, as the same UTF-8 text.
                                        byte[] tail = System.Text.Encoding.UTF8.GetBytes(sr.ReadToEnd());
                                        ms.Write(tail, 0, tail.Length);
                                    }
                                    finally
                                    { sr.Close(); }
                                }
                            }
                            finally
                            { fs.Close(); }
                        }

                        //Open the pointed file again, so we can delete it's content
                        using (System.IO.FileStream fs = fileInfo.Open(FileMode.Open, FileAccess.Write))
                        {
                            try
                            {
                                // Reading closes first, then the file is cut and rewritten with
                                // the kept tail, leaving it shorter than the limit.
                                fs.SetLength(0);//deletes file contents

                                //Copies MemoryStream Content into the selected new file, wiped.
                                ms.WriteTo(fs);
                                fs.Flush();
                            }
                            finally
                            { fs.Close(); }
                        }
                    }
                    finally
                    {
                        if (ms.CanRead || ms.CanWrite || ms.CanSeek)
                            ms.Close();
                    }
                }
            }
            catch { }
        }

        /// <summary> 
        /// Sends an email problem report.
        /// </summary> 
        /// <param name="senderAddress">The email that will have the email message.</param>
        /// <param name="subject">Email subject.</param>
        /// <param name="body">Email body message.</param>
        public static void ReportProblem(string senderAddress, string subject, string body, RDOSession session)
        {
            Redemption.RDOFolder Outbox = null;
            Redemption.RDOMail ft_Email = null;
            // Guards against a nested report, e.g. when logging inside this method starts another
            // report. It returns before the try, so the finally below leaves the report in progress
            // and its session alone.
            if (inReport)
            {
                return;
            }
            try
            {
                try
                {
                    inReport = true;
                    //replaces '\n' to the corresponding escape sequence.
                    body = body.Replace("\\n", "\n");

                    string[] attachments = null;
                    try
                    {
                        if (Directory.Exists(LogFolder))
                            attachments = Directory.GetFiles(LogFolder, "*.log", SearchOption.AllDirectories); //gets all files recursively
                    }
                    catch
                    { }

                    if (!session.LoggedOn)
                    { session.Logon(null, null, null, false, null, true); }

                    Outbox = session.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderOutbox);
                    ft_Email = Outbox.Items.Add("IPM.Note");

                    if (ft_Email != null)
                    {
                        ft_Email.To = senderAddress;
                        ft_Email.Subject = subject;
                        ft_Email.Body = body;

                        //Attachment
                        if (attachments != null)
                            foreach (string file in attachments)
                            {
                                ft_Email.Attachments.Add(file, null);
                            }

                        ft_Email.Save();
                        // Save comes before Send so the item exists in the Outbox before it is
                        // sent.
                        ft_Email.Send();
                    }
                }
                catch (Exception exc)
                {
                    // Every failure is wrapped so the outer catch can check for a
                    // password-protected PST.
                    throw new PSTPasswordProtectedException(exc);
                }
            }
            catch (PSTPasswordProtectedException pstException)
            {
                if (pstException.PasswordProtected)
                {
                    throw new Exception("Unable to send the problem report. Default Outlook PST is password-protected.");
                }
                // Other failures are rethrown as the first exception, so callers see the real
                // error and not the wrapper.
                throw pstException.RealException;
            }
            finally
            {
                // Cleared in finally so a failed report does not block later ones.
                inReport = false;

                JaldaRel.Log.FTComObjects.ReleaseComObject(ft_Email);
                ft_Email = null;

                JaldaRel.Log.FTComObjects.ReleaseComObject(Outbox);
                Outbox = null;

                try
                {
                    // The caller's session is released here too, so it cannot be used again after
                    // this call.
                    JaldaRel.Log.FTComObjects.ReleaseComObject(session);
                }
                catch (Exception)
                { }
                finally {
                    session = null;
                }                
            }
        }

        private static bool inReport = false;

        /// <summary> 
        /// Flushes, closes and disposes the listeners in 'System.Diagnostics.Trace.Listeners'
        /// </summary> 
        public static void FlushAndDispose()
        {
            try
            {
                // Only the fixed-name listeners are closed; per-profile server listeners, named
                // with a profile suffix, stay open.
                foreach (ListenerNames listener in System.Enum.GetValues(typeof(ListenerNames)))
                {
                    TraceListener listenerObj = System.Diagnostics.Trace.Listeners[listener.ToString()];
                    if (listenerObj != null)
                    {
                        listenerObj.Flush();
                        listenerObj.Close();
                        listenerObj.Dispose();
                    }
                }
            }
            catch (Exception)
            { }
        }

        /// <summary>
        /// Turns on the debug listener, which writes to "debug.log" in the given folder and also
        /// receives errors and information.
        /// </summary>
        public static void ConfigureDebug(string logFolder, int TruncateWhenExceed, int TruncateLogsTo)
        {
            try
            {
                DebugEnabled = true;
                LogFolder = logFolder;

                //Creates FT_Logs folder if not exists
                if (!Directory.Exists(LogFolder))
                {
                    Directory.CreateDirectory(LogFolder);
                }

                //creates local .log file path
                string debugLogFile = Path.Combine(logFolder, "debug.log");

                TraceListener DebugListener = System.Diagnostics.Trace.Listeners[ListenerNames.DebugListener.ToString()];
                if (DebugListener != null)//if debug listener exists we remove and create it again only if the log file name has changed
                {
                    // This compares to the main log file, not debug.log, so an existing debug
                    // listener is nearly always rebuilt.
                    if (((DefaultTraceListener)DebugListener).LogFileName != LocalLogFile)
                    {
                        DebugListener.Flush();
                        DebugListener.Close();
                        System.Diagnostics.Trace.Listeners.Remove(DebugListener);
                        DebugListener = FTLog.CreateLocalTraceListener(ListenerNames.DebugListener.ToString(), debugLogFile, TruncateWhenExceed, TruncateLogsTo);
                        System.Diagnostics.Trace.Listeners.Add(DebugListener);
                    }
                }
                else //that one for the first time configured
                {
                    DebugListener = FTLog.CreateLocalTraceListener(ListenerNames.DebugListener.ToString(), debugLogFile, TruncateWhenExceed, TruncateLogsTo);
                    System.Diagnostics.Trace.Listeners.Add(DebugListener);
                }
            }
            catch (Exception)
            {
                //If it's not able to configure the debug log system, the error will be just ignored
            }
        }
    }
}
