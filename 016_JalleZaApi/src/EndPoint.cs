/*
 * Supplies one fixed base address for reaching the API server.
 */
namespace JalleZa.Api
{
	public static class EndPoint
	{
                public static string Localhost => "http://api-server.example:64213";

	}
}
