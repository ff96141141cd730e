/*
 * Declares the reports contract: every member takes session info and a report or view name,
 * returning report data as a DataSet, a DataTable or raw bytes.
 */
using System.Data;
using EVVETIA.EPLEX.BLayer.EPLEXTools;

namespace EVVETIA.EPLEX.BLayer.ServerInterfaces
{
    public interface IEPLEXReports
    {
        DataSet ReportsDataSet(CSessionAuthenticationInfo sessionInfo);
        /// <summary>
        /// Unlike the other members, this returns the data as a byte array, and takes the view,
        /// criteria and sort as plain strings.
        /// </summary>
        byte[] AccessDataSet(CSessionAuthenticationInfo SessionAuthenticationInfo, string reportName, string viewName, string criteria, string sort);
        DataSet AccessSubDataSet(CSessionAuthenticationInfo sessionInfo, string reportName);
        DataTable AccessFiltersDataTable(CSessionAuthenticationInfo sessionInfo, string reportName);
        DataTable AccessSortDatatable(CSessionAuthenticationInfo sessionInfo, string reportName);

        //Report validation
        DataTable AccessDataTableForView(CSessionAuthenticationInfo sessionInfo, string viewName);
    }
}
