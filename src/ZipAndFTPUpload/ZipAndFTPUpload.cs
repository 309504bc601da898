/*
 * Host routine that compresses the file named by the first input argument and uploads it by FTP to
 * the client's uploads directory as its base name plus .zip, returning true only when the upload
 * reports success.
 */
using System;

[Serializable]
public class ZipAndFTPUpload : CTSHost.IBasicRoutineRun1
{
	public virtual bool RunRoutine(CTSHost.ServerContextAccessor oServerContextAccessor,
		CTSHost.SessionContextAccessor oSessionContextAccessor,
		CTSHost.CallParamsAccessor oCallParamsAccessor)
	{
		CTCommon.LogUtil oLogUtil = CTCommon.LogUtil.Instance;
		bool blnRoutineExcRetVal = false;

		try
		{
			if ( oCallParamsAccessor.InputArgs.Count == 0 )
			{
				oCallParamsAccessor.OutputErrors.Add("No file path provided");

			}
			else
			{
				string strFilePath = Convert.ToString(oCallParamsAccessor.InputArgs[0]);
				string strFileName = System.IO.Path.GetFileName(strFilePath);
				// Only the last extension is replaced: "a.tar.gz" becomes "a.tar.zip", and a name
				// with no dot just gets ".zip" appended.
				int dot = strFileName.LastIndexOf(".");
				if(dot > -1)
				{
					strFileName = strFileName.Substring(0,dot);
				}
				strFileName = strFileName + ".zip";

				CTCommon.FTPClient oFTPClient = oServerContextAccessor.GetFTPClient() as CTCommon.FTPClient;

				CTCommon.BasicRetStruct basicRetStruct = oFTPClient.CompressAndUploadFile(strFilePath,Convert.ToString(oFTPClient.FTPUploadsDir),strFileName) as CTCommon.BasicRetStruct;
				// The as cast also yields null for a result of another type, which counts as
				// failure.
				if (basicRetStruct == null)
				{
					oCallParamsAccessor.OutputErrors.Add("Upload operation failed");
				}
				else
				{
					blnRoutineExcRetVal = Convert.ToBoolean(basicRetStruct.ReturnCode);
					if (!blnRoutineExcRetVal)
					{
						oCallParamsAccessor.OutputErrors.Add("Upload operation failed");
					}
				}
			}

		}
		catch ( Exception exc )
		{
			// Exceptions leave the result false; the message goes to the caller and the full text
			// to the log.
			oCallParamsAccessor.OutputErrors.Add(exc.Message);
			oLogUtil.LogOutput(1,5,Convert.ToString(exc));
		}
		return blnRoutineExcRetVal;
	}
}
