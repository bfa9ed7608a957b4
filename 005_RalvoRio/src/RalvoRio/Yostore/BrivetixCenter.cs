/*
 * Declares FileRelay and ServiceGateway, each holding only an empty parameterless constructor.
 */
using System.Management;
using System.Windows.Forms;

namespace RalvoRio.Yostore
{
    public class FileRelay
    {
        public FileRelay()
        {

        }



    }

    public class ServiceGateway
    {
        public ServiceGateway()
        {
        }


    }
}
