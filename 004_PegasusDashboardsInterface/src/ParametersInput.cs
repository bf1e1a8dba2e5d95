using System.Data.OleDb;
using System.Xml.Serialization;

namespace Pegasus.DashboardsInterface
{
}
