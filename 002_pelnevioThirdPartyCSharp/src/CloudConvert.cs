/*
 * Builds one CloudConvert job from a list of ConvertJob items. Each item adds three chained tasks:
 * an upload import, a conversion, and an export to an Azure blob. After the job is created, each
 * item's bytes are uploaded to the form URL the service returned for its upload task. The code
 * then waits for the whole job and pairs each item's file name with the first file its export task
 * produced.
 */
using CloudConvert.API;
using pelnevio.Common.Logging;
using pelnevio.Common.Utilities;
using pelnevio.ThirdParty.CSharp.Azure.BlobStorage;
using System;
using System.Collections.Generic;
using System.Dynamic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;

namespace pelnevio.ThirdParty.CSharp
{
    public static class CloudConvert
    {

        private const string API_KEY = "YOUR_CLOUDCONVERT_API_KEY";
        private const string API_SANDBOX_KEY = "YOUR_CLOUDCONVERT_SANDBOX_API_KEY";
        private static CloudConvertAPI _cloudConvert;
        private static CloudConvertAPI cloudConvert
        {
            get
            {
                // The client is cached on first use, so UseSandbox must be set before the first
                // call; changing it later has no effect on the key or the mode.
                if (_cloudConvert == null)
                    _cloudConvert = new CloudConvertAPI(UseSandbox ? API_SANDBOX_KEY : API_KEY, UseSandbox);
                return _cloudConvert;
            }
        }
        public static bool UseSandbox = false;
        private static readonly LogService log = new LogService(NLog.LogManager.GetCurrentClassLogger());

        /// <summary>
        /// Preconditions: Source file must be local
        /// </summary>
        public static async Task<IEnumerable<JobResultBase<string>>> RunConversion(IEnumerable<ConvertJob> jobs, string azureContainerName)
        {
            try
            {
                //Create jobs Obj <source_file, (convert_file, (export to Azure))>
                dynamic taskRequests = new ExpandoObject();
                // Materialized so that the loops and the final projection see the same instances;
                // a lazy sequence creating new ConvertJob objects would give new indices and blob
                // ids on each pass, and the task names would no longer match.
                jobs = jobs.ToList();

                // Each ExpandoObject key becomes a task name in the request; a repeated name makes
                // Add throw.
                foreach (var Job in jobs)
                {
                    (taskRequests as IDictionary<string, Object>).Add(Job.uploadTaskName, new global::CloudConvert.API.Models.ImportOperations.ImportUploadCreateRequest());
                    var dict = taskRequests as IDictionary<string, Object>;
                    (taskRequests as IDictionary<string, Object>).Add(Job.convertTaskName, new global::CloudConvert.API.Models.TaskOperations.ConvertCreateRequest()
                    {
                        // Tasks are chained by name, e.g. the item with index 3 gives
                        // source_file_3, then convert_file_3, then export_file_3.
                        Input = Job.uploadTaskName,
                        Input_Format = Job.inputFormat,
                        Output_Format = Job.outputFormat,
                    });
                    // The converted file is written to the given container under the item's
                    // blobID.
                    dict.Add(Job.exportTaskName, new global::CloudConvert.API.Models.ExportOperations.ExportAzureBlobCreateRequest()
                    {
                        Input = Job.convertTaskName,
                        Storage_Account = "examplestorage",
                        Sas_Token = BlobService.SasToken,
                        Container = azureContainerName,
                        Blob = Job.blobID,
                    });
                }

                //Create job in CloudConvert
                var ConvertJob = await cloudConvert.CreateJobAsync(new global::CloudConvert.API.Models.JobModels.JobCreateRequest()
                {
                    Tasks = taskRequests,
                    Tag = "JobID ", //useful for handling multiple converts
                });
                foreach (var Job in jobs)
                {
                    // Uploads can only start after CreateJobAsync, because the upload URL and form
                    // parameters come from the created task's result.
                    var uploadTask = ConvertJob.Data.Tasks.FirstOrDefault(t => t.Name == Job.uploadTaskName);
                    await cloudConvert.UploadAsync(
                        uploadTask.Result.Form.Url.ToString(),
                        Job.data, Job.fullInputFilename,
                        uploadTask.Result.Form.Parameters);
                }

                //Poll job until it's done
                var DownloadJob = await cloudConvert.WaitJobAsync(ConvertJob.Data.Id);

                // The Select is deferred, so these lookups run when the caller enumerates the
                // result.
                return jobs.Select(Job => new JobResultBase<string>(
                        Job.fileNameWithoutExtension,
                        DownloadJob.Data.Tasks.Find(t => t.Name == Job.exportTaskName).Result.Files.First().Filename));
                }
            catch (Exception ex)
            {
                log.Error(ex, "CloudConversion");
                // Logs the failure and rethrows, so callers still see the exception.
                throw ex;
            }

        }

        public class ConvertJob
        {
            public readonly string blobID;
            private byte[] _data = null;
            public byte[] data
            {
                get
                {
                    // Bytes assigned through the setter take precedence; otherwise the file is
                    // read once and cached.
                    if (_data == null && localFilepath != "")
                    {
                        _data = File.ReadAllBytes(localFilepath);
                    }
                    return _data;
                }
                set { _data = value; }
            }
            private string _fileNameWithoutExtension="";
            public string fileNameWithoutExtension
            { 
                get
                {
                    // An explicitly set name wins; otherwise it comes from the path, e.g.
                    // "C:\docs\report.docx" gives "report", and fullInputFilename becomes
                    // "report.docx" with the default format.
                    return localFilepath != "" && _fileNameWithoutExtension == "" ? Path.GetFileNameWithoutExtension(localFilepath) : _fileNameWithoutExtension;
                }
                set
                {
                    _fileNameWithoutExtension = value;
                }
            }
            public string localFilepath = "";
            public string fullInputFilename => fileNameWithoutExtension + "." + inputFormat;
            public string uploadTaskName => string.Format("source_file_{0}", i);
            public string convertTaskName => string.Format("convert_file_{0}", i);
            public string exportTaskName => string.Format("export_file_{0}", i);
            public string inputFormat = "docx";
            public string outputFormat = "pdf";

            private static int count = 0;
            private readonly int i;

            public ConvertJob()
            {
                // A shared counter numbers the instances 0, 1, 2 and so on, which keeps task names
                // distinct within one job.
                this.i = count++;
                blobID = Guid.NewGuid().ToString();
            }

        }


    }
}
