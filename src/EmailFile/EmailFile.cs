/*
 * Reads the file whose path is the first input argument and returns its bare file name and
 * Base64-encoded contents as two output arguments. Any exception is added to the output errors and
 * logged, and the routine then returns false.
 */
using System; 
using CTSHost; 
using CTCommon; 
 
[Serializable]
public class EmailFile : IBasicRoutineRun1 
{ 
    public virtual bool RunRoutine(ServerContextAccessor oServerContextAccessor, SessionContextAccessor oSessionContextAccessor, CallParamsAccessor oCallParamsAccessor) 
    { 
        LogUtil log = LogUtil.Instance; 
        bool bRetValue = false; 
 
        try 
        { 
            if (oCallParamsAccessor.InputArgs.Count == 0) 
            {
                oCallParamsAccessor.OutputErrors.Add("No directory name provided");
                return false;
            } 
            string sFileName = Convert.ToString(oCallParamsAccessor.InputArgs[0]);
            // GetFileName drops the directory part, so "C:\data\a.pdf" yields "a.pdf".
            string sBaseName = System.IO.Path.GetFileName(sFileName);
            Byte[] buffer = System.IO.File.ReadAllBytes(sFileName);
            string sEncodedFile = Convert.ToBase64String(buffer);

            // The name is added first and the contents second.
            oCallParamsAccessor.OutputArgs.Add(sBaseName);
            oCallParamsAccessor.OutputArgs.Add(sEncodedFile); 
 
            bRetValue = true; 
        } 
        catch (Exception e) 
        { 
            oCallParamsAccessor.OutputErrors.Add(e.Message); 
            // Callers receive only the message, while the log gets the full exception text.
            log.LogOutput(1, LogUtil.LOG_SEVERITIES.Error, Convert.ToString(e)); 
        } 
        return bRetValue; 
    } 
}
