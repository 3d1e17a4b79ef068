// Stand-in for the deploy web service that ServiceClient calls: a WCF service on BasicHttpBinding
// that serves the files of a folder as <folder>/<customer>/<file>.
// Usage: mono DeployService.exe <folder> <address, e.g. http://127.0.0.1:8080/Service.svc>
using System;
using System.IO;
using System.ServiceModel;
using System.Threading;

namespace FenveZa
{
    /// <summary>
    /// One instance answers every call, and it maps each request to the folder given at start-up
    /// with backslashes turned into the local separator; UpdateTime reports the file's UTC
    /// last-write time, and GetProgram, GetView and GetFramework only throw NotSupportedException.
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single)]
    class DeployService : IService
    {
        private readonly string folder;

        DeployService(string folder)
        {
            this.folder = folder;
        }

        private string LocalPath(string customerName, string filePath)
        {
            return Path.Combine(folder, customerName, filePath.Replace('\\', Path.DirectorySeparatorChar));
        }

        public DateTime UpdateTime(string customerName, string moduleName, string itemName)
        {
            return File.GetLastWriteTimeUtc(LocalPath(customerName, moduleName + "\\" + itemName));
        }

        public byte[] GetFile(string customerName, string filePath)
        {
            return File.ReadAllBytes(LocalPath(customerName, filePath));
        }

        public byte[] GetProgram(string customerName, string moduleName, string programName)
        {
            throw new NotSupportedException();
        }

        public byte[] GetView(string customerName, string moduleName, string viewName)
        {
            throw new NotSupportedException();
        }

        public byte[] GetFramework(string customerName)
        {
            throw new NotSupportedException();
        }

        static void Main(string[] args)
        {
            ServiceHost host = new ServiceHost(new DeployService(args[0]));
            host.AddServiceEndpoint(typeof(IService), new BasicHttpBinding(), args[1]);
            host.Open();
            Console.WriteLine("ready");
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
