/*
 * Nests in the partial Statistic class the enums for value intervals, worker jobs and one worker
 * job parameter.
 */
namespace Finanzmanager.ViewModel.Usercontrol.Workspace
{
   public partial class Statistic : WorkspaceBase
   {
      public enum EValueInterval
      {
         Month = 0,
         /// <summary>
         /// Quarter and Year take the implicit values 1 and 2 after Month's 0.
         /// </summary>
         Quarter,
         Year,
         /// <summary>
         /// CalculateBankAccounts names the monthly interval None.
         /// </summary>
         None = Month
      };

      private enum EWorkerJob
      {
         /// <summary>
         /// DoAll's value 999 lies above every single job value, which run from 10 to 100.
         /// </summary>
         DoAll = 999,
         DrawChart = 10,
         Calculate = 30,
         BookingBasis = 50,
         CreateTagTreeView = 85,
         CreateBankAccountTreeView = 90,
         CreateCategoryTreeView = 95,
         CreateUserTreeView = 100
      };

      private enum EWorkerJobParam
      {
         InitialSelectTreeItems = 0
      };
   }
}
