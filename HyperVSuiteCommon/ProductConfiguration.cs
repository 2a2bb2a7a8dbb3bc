/*
 * Loads and saves ProductConfig as XML at mGlob.ConfigurationFilePath; Deserialize replaces the
 * shared ProductConfig, so the empty default is in use until it succeeds.
 */
using System.IO;
using System.Xml.Serialization;
using Hyper_V_Suite_Common;

namespace ProductConfiguration
{
	// The suite's configuration file (mGlob.ConfigurationFilePath): the data folder chosen for the
	// suite.
	public class ProductConfig
	{
		public string CommonAppPath { get; set; }
	}

	public static class ConfigurationManager
	{
		public static ProductConfig ProductConfig { get; set; } = new ProductConfig();

		public static void Deserialize()
		{
			// A missing file or malformed XML throws here, and ProductConfig keeps its previous
			// value.
			using (var stream = File.OpenRead(mGlob.ConfigurationFilePath))
			{
				ProductConfig = (ProductConfig)new XmlSerializer(typeof(ProductConfig)).Deserialize(stream);
			}
		}

		public static void Serialize()
		{
			using (var stream = File.Create(mGlob.ConfigurationFilePath))
			{
				new XmlSerializer(typeof(ProductConfig)).Serialize(stream, ProductConfig);
			}
		}
	}
}
