/*
 * Builds an HTML table of running processes with their CPU and memory usage, and returns it
 * base64-encoded through the host's output arguments. RunRoutine maps process ids to
 * performance-counter instance names, then creates a CPU counter and a memory counter for each
 * process and takes a first reading. It sleeps for one second, takes second readings to fill the
 * rows, and disposes every counter. An exception outside the per-process try blocks goes to
 * OutputErrors and the log, and the method returns false. ProcessListLauncher.Main separately
 * creates a JScript engine and imports three namespaces through a temporarily pushed scope.
 */
using System;
using System.Collections;
using System.Text;
using System.Diagnostics;

/// <summary>
/// Carries one process's id, name and two open counters from the first reading to the second;
/// RunRoutine disposes the counters.
/// </summary>
[Serializable]
public class PerfCounterStruct
{
	public int ProcessID;
	public string ProcessName;
	public PerformanceCounter CPUCounter;
	public PerformanceCounter RAMCounter;
	public PerfCounterStruct()
	{
	}
}

[Serializable]
public class ListProcesses
: CTSHost.IBasicRoutineRun1
    {
        public virtual bool RunRoutine(
            CTSHost.ServerContextAccessor oServerContextAccessor,
            CTSHost.SessionContextAccessor oSessionContextAccessor,
            CTSHost.CallParamsAccessor oCallParamsAccessor)
        {

            CTCommon.LogUtil oLogUtil;

            oLogUtil = CTCommon.LogUtil.Instance;
			bool bSuccess = false;
            try
            {

				// Holds only the processes whose counters were created and first read without
				// error; any process that fails is skipped.
				ArrayList alProcTable = new ArrayList();

				Process[] processlist = Process.GetProcesses();
				PerformanceCounter pcProcessCPU, pcProcessRAM=null;
				PerfCounterStruct pcStruct;

				// Counter instances are named by image name, with "#1", "#2"... for processes that
				// share one, so each process's instance is the one whose "ID Process" is its id.
				// Where the category has no such counter (Mono), the id itself names the instance.
				PerformanceCounterCategory pccProcess = new PerformanceCounterCategory("Process");
				// Keys are ints cast from RawValue, so the lookup by Process.Id matches them; a
				// repeated id keeps the last instance name read.
				Hashtable htInstanceByID = new Hashtable();
				if (pccProcess.CounterExists("ID Process"))
				{
					foreach (InstanceData idProcess in pccProcess.ReadCategory()["ID Process"].Values)
					{
						// "_Total" aggregates every process, so it must not be mapped to an id.
						if (idProcess.InstanceName != "_Total")
							htInstanceByID[(int)idProcess.RawValue] = idProcess.InstanceName;
					}
				}

				for (int i=0; i < processlist.Length; i++) 
				{
					/* zero out the process list for the first reading, report from second reading */
					try
					{
						Process OneProcess = processlist[i];
						// A process missing from the table, such as one started after the category
						// was read, falls back to its id string.
						string sInstance = (string)htInstanceByID[OneProcess.Id] ?? OneProcess.Id.ToString();
						pcProcessCPU = new PerformanceCounter("Process", "% Processor Time", sInstance);
						// This first read sets the baseline, so the second read reports usage over
						// the interval between the two.
						pcProcessCPU.NextValue();
						
						// use "Working Set" where "Working Set - Private" is not available
						try
						{
							pcProcessRAM = new PerformanceCounter("Process", "Working Set - Private", sInstance);
						}
						catch(Exception ew)
						{
							pcProcessRAM = new PerformanceCounter("Process", "Working Set", sInstance);
						}
						pcProcessRAM.NextValue();
						pcStruct = new PerfCounterStruct();
						pcStruct.ProcessID = OneProcess.Id;
						pcStruct.ProcessName = OneProcess.ProcessName;
						pcStruct.CPUCounter = pcProcessCPU;
						pcStruct.RAMCounter = pcProcessRAM;
						alProcTable.Add(pcStruct);
					}
					catch(Exception ew2)
					{
					}
				}
                // Fixes the sampling interval between the two reads of each CPU counter.
                System.Threading.Thread.Sleep(1000);
				StringBuilder sb = new StringBuilder();
				sb.Append("<html><body><table border=1><tr><th>Process ID</th><th>Image Name</th><th>CPU Usage</th><th>Memory Usage</th></tr>");
				for (int i=0; i < alProcTable.Count; i++) 
				{
					// The finally block disposes both counters for every entry, whether or not its
					// row was written.
					try
					{
						pcStruct = ((PerfCounterStruct)alProcTable[i]);
						sb.Append("<tr>");
						sb.Append("<td>" + pcStruct.ProcessID + "</td>");
						sb.Append("<td>" + pcStruct.ProcessName + "</td>");
						// The counter sums usage across all cores, so dividing by the core count
						// scales it to 0–100; for example, 150 on 4 cores shows 37.5%.
						sb.Append("<td>" + Math.Round(((double)pcStruct.CPUCounter.NextValue()/Environment.ProcessorCount),1,MidpointRounding.AwayFromZero) + "%" + "</td>");
						// Converts bytes to KB; for example, 5,000,000 bytes gives 4882.8125,
						// which rounds to 4883KB.
						sb.Append("<td align=right>" + Math.Round(Convert.ToInt64(pcStruct.RAMCounter.NextValue()) / 1024.0) + "KB" + "</td>");
						sb.Append("</tr>");
					}
					catch(Exception ew3)
					{
					}
					finally
					{
						((PerfCounterStruct)alProcTable[i]).CPUCounter.Dispose();
						((PerfCounterStruct)alProcTable[i]).RAMCounter.Dispose();
					}
				}
				sb.Append("</table></body></html>");
				// The caller gets a file name followed by its base64 content, in that order.
				oCallParamsAccessor.OutputArgs.Add("ProcList.html");
				oCallParamsAccessor.OutputArgs.Add(
					oServerContextAccessor.StringToBase64String(sb.ToString()));
				

                bSuccess = true;
            }
            catch (Exception ex)
            {
                // The caller receives only the message; the log at ERROR gets the full exception
                // text.
                oCallParamsAccessor.OutputErrors.Add(ex.Message);
                oLogUtil.LogOutput(CTCommon.LogUtil.LevelEnum.ERROR, 5, ex.ToString());
            }
            return bSuccess;
        }
    }

    /// <summary>
    /// A JScript global scope that shares its parent scope's engine.
    /// </summary>
    public class NamespaceImportScope : Microsoft.JScript.GlobalScope {
        public NamespaceImportScope(Microsoft.JScript.GlobalScope parentScope) : 
                base(parentScope, parentScope.engine) {
        }
        public object ImportSystemNamespaces() {
            Microsoft.JScript.Import.JScriptImport("System", this.engine);
            Microsoft.JScript.Import.JScriptImport("System.Collections", this.engine);
            Microsoft.JScript.Import.JScriptImport("System.Reflection", this.engine);
            return null;
        }
    }
    
    public class ProcessListLauncher {
        public static void Main(String[] appArgs) {
            // Creates the engine with these assembly references available to it.
            Microsoft.JScript.GlobalScope globalScope = Microsoft.JScript.Vsa.VsaEngine.
                CreateEngineAndGetGlobalScope(true, new System.String[] {
                    "CTCommon, Version=2.0.2.0, Culture=neutral, PublicKeyToken=85f024f73da0c814", 
                    "CTSHost, Version=2.0.2.0, Culture=neutral, PublicKeyToken=85f024f73da0c814", 
                    "CTRClient, Version=2.0.1.0, Culture=neutral, PublicKeyToken=85f024f73da0c814", 
                    "System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089", 
                    "mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"});
            NamespaceImportScope importScope = new NamespaceImportScope(globalScope);
            // Pushing makes the imports land in importScope, and popping afterwards restores the
            // engine's previous scope.
            globalScope.engine.PushScriptObject(importScope);
            importScope.ImportSystemNamespaces();
            globalScope.engine.PopScriptObject();
        }
    }
