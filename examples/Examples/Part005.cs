using System;
using Bentley.Connect.Advisor.Api2;

namespace Examples
{
    /// <summary>005: writes the advisor settings, creates the API through CAApiFactory and calls it.
    /// CA_SERVICE_DEBUG (or the setting CONNECTAdvisor_DetectedImplementationDirectory) names the folder of the factory DLL.</summary>
    public static class Part005
    {
        public static int Run(string[] args)
        {
            CAApiFactory.ProductName = args.Length > 0 ? args[0] : "Back end";
            CAApiFactory.ProductVersion = "10.0";
            CAApiFactory.ProductId = 1234;
            Console.WriteLine("ProductName={0} ProductVersion={1} ProductId={2}", CAApiFactory.ProductName, CAApiFactory.ProductVersion, CAApiFactory.ProductId);

            ICAApi2 api = CAApiFactory.CreateApi();
            if (api == null)
            {
                Console.WriteLine("CreateApi returned null (no factory found); ImplementationDirectory={0}", CAApiFactory.ImplementationDirectory);
                return 1;
            }
            Console.WriteLine("ImplementationDirectory={0}", CAApiFactory.ImplementationDirectory);
            Console.WriteLine("BeginInitialize={0} FinishInitialize={1}", api.BeginInitialize(), api.FinishInitialize());
            Console.WriteLine("Show={0} IsAdvisorDialogOpen={1}", api.Show(args.Length > 1 ? args[1] : "terrain"), api.IsAdvisorDialogOpen());
            Console.WriteLine("SetConnectedProjectGuid={0}", api.SetConnectedProjectGuid(Guid.NewGuid().ToString()));
            Console.WriteLine("CloseAdvisorDialog={0} IsAdvisorDialogOpen={1}", api.CloseAdvisorDialog(), api.IsAdvisorDialogOpen());
            api.Dispose();
            return 0;
        }
    }
}
