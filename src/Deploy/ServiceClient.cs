using System;
using System.IO;

namespace FenveZa
{
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    public class ServiceClient : System.ServiceModel.ClientBase<IService>, IService
    {

        private static ServiceClient mServiceClient;

        public ServiceClient()
        {
        }

        public ServiceClient(string endpointConfigurationName) : 
                base(endpointConfigurationName)
        {
        }

        public ServiceClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress)
        {
        }

        public ServiceClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress)
        {
        }

        public ServiceClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress)
        {
        }

        public System.DateTime UpdateTime(string customerName, string moduleName, string itemName)
        {
            return base.Channel.UpdateTime(customerName, moduleName, itemName);
        }

        public byte[] GetProgram(string customerName, string moduleName, string programName)
        {
            return base.Channel.GetProgram(customerName, moduleName, programName);
        }

        public byte[] GetView(string customerName, string moduleName, string viewName)
        {
            return base.Channel.GetView(customerName, moduleName, viewName);
        }

        public byte[] GetFramework(string customerName)
        {
            return base.Channel.GetFramework(customerName);
        }

        public byte[] GetFile(string customerName, string filePath)
        {
            return base.Channel.GetFile(customerName, filePath);
        }

        public static ServiceClient GlobalDeployClient
        {
            get
            {
                if (mServiceClient == null)
                    mServiceClient = new ServiceClient();
                return mServiceClient;
            }
        }

        public void DownloadFileIfNeeded(string customerName, string fileName, bool force = false)
        {
            DateTime serverDate = new DateTime();
            DateTime clientDate = new DateTime();
            try
            {
                serverDate = UpdateTime(customerName, @"_FrameworkRK", fileName);
                clientDate = LocalUpdateTime(customerName, @"_FrameworkRK" + @"\" + fileName);
                if (force || DateTime.Compare(serverDate, clientDate) > 0)
                    DownloadFile(customerName, @"_FrameworkRK" + @"\" + fileName);
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(string.Format(
                    "Customer: {1}{0}Local Time: {2}{0}Remote Time:{3}{0}File Name:{4}{0}Exception: {5}",
                    System.Environment.NewLine,
                    customerName,
                    clientDate,
                    serverDate,
                    fileName,
                    ex.Message),
                    "DraroVo"
                    );
            }
        }

        public void DownloadFile(string customerName, string filePath)
        {
            byte[] contents = GetFile(customerName, filePath);
            string folder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData);
            string localFileName = Path.Combine(folder, string.Format(@"DraroVo\{0}\", customerName), filePath);
            System.IO.FileInfo file = new System.IO.FileInfo(localFileName);
            file.Directory.Create();
            File.WriteAllBytes(localFileName, contents);
        }

        private void ClearFolder(string folder)
        {
            if (Directory.Exists(folder))
                Directory.Delete(folder, true);
        }

        private DateTime LocalUpdateTime(string customerName, string itemName)
        {
            string folder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData);
            string file = Path.Combine(folder, string.Format(@"DraroVo\{0}\{1}", customerName, itemName));

            if (File.Exists(file))
                return File.GetLastWriteTimeUtc(file);
            else
                return DateTime.MinValue;
        }

        private DateTime LocalFileUpdateTime(string customerName, string filePath)
        {
            if (File.Exists(filePath))
                return File.GetLastWriteTimeUtc(filePath);
            else
                return DateTime.MinValue;
        }

        private void TryWriteFile(string path, byte[] data, int tries = 0)
        {
            try
            {
                File.WriteAllBytes(path, data);
            }
            catch (Exception)
            {
                File.Delete(path + ".old");
                File.Move(path, path + ".old");
                if (tries == 0)
                    TryWriteFile(path, data, tries + 1);
            }
        }

    }
}
