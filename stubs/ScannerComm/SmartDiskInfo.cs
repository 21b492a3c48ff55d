// Stand-in for the disk service's client library ScannerComm: the S.M.A.R.T. data of a disk
// (Info.SmartDiskInfo, stored under its DiskInfo), the interpretation that says which raw values
// warn (Info.SmartMeanings, stored under the SmartDiskInfo), and the rules computed from both and
// from the disk's settings (its ignored warnings).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Serialization;
using CoveUtil.OmniStore;
using static ScannerComm.Info.Settings.Disk.SmartWarningIgnore;

namespace ScannerComm.Info
{
	[Serializable]
	public class SmartDiskInfo : IStorable
	{
		/// <summary>The drive's own failure prediction (S.M.A.R.T. status).</summary>
		public bool PredictFailure { get; set; }
		public List<SmartAttributeThresholdPair> Attributes { get; set; } = new List<SmartAttributeThresholdPair>();
		/// <summary>The drive's SCT temperature history (°C, oldest first, -128: no valid sample), one sample per interval.</summary>
		public short[] SctTemperatureHistory { get; set; }
		public int SctSampleIntervalMinutes { get; set; }
		/// <summary>When the newest sample was taken; null when unknown.</summary>
		public DateTime? SctHistoryTime { get; set; }

		/// <summary>The attributes, judged with the given interpretation and disk settings (either may be null).</summary>
		public IEnumerable<SmartAttributeThresholdPair> GetAttributes(SmartMeanings meanings, Settings.Disk settings) =>
			Attributes.Select(p => new SmartAttributeThresholdPair { Threshold = p.Threshold, Attribute = new SmartAttribute { Native = p.Attribute.Native, Meanings = meanings, Settings = settings } });

		/// <summary>The raw low byte of the temperature attribute: the one the interpretation names, else 194, else 190.</summary>
		public double? TemperatureC(SmartMeanings meanings, Settings.Disk settings)
		{
			var ids = new[] { meanings?.TemperatureAttributeId ?? 0, 194, 190 };
			var attribute = ids.Select(id => Attributes.FirstOrDefault(p => p.Attribute.Native.ID == id)).FirstOrDefault(p => p != null);
			return attribute == null ? (double?)null : attribute.Attribute.Native.RawValue & 0xFF;
		}

		public bool HasWarning(SmartMeanings meanings, Settings.Disk settings) => GetAttributes(meanings, settings).Any(p => p.Attribute.HasWarning(false).Result);

		public bool IsPastThreshold(SmartMeanings meanings, Settings.Disk settings) => GetAttributes(meanings, settings).Any(p => p.IsPastThreshold(false));

		public bool IsPastThresholdAdvisory(SmartMeanings meanings, Settings.Disk settings) => GetAttributes(meanings, settings).Any(p => p.IsPastThreshold(false) && !p.Attribute.IsPreFailureType);

		public bool IsPastThresholdPreFailure(SmartMeanings meanings, Settings.Disk settings) => GetAttributes(meanings, settings).Any(p => p.IsPastThreshold(false) && p.Attribute.IsPreFailureType);
	}

	/// <summary>The attribute as the drive reports it.</summary>
	[Serializable]
	public struct NativeSmartAttribute
	{
		public byte ID { get; set; }
		/// <summary>Bit 0 set: a pre-failure attribute; clear: an advisory one.</summary>
		public ushort Flags { get; set; }
		/// <summary>The normalized value (lower is worse).</summary>
		public byte Value { get; set; }
		public long RawValue { get; set; }
	}

	[Serializable]
	public class SmartAttribute
	{
		public NativeSmartAttribute Native { get; set; }
		[XmlIgnore] public SmartMeanings Meanings { get; set; }
		[XmlIgnore] public Settings.Disk Settings { get; set; }

		public bool IsPreFailureType => (Native.Flags & 1) != 0;

		public object GetWarningValue() => Native.RawValue;

		/// <summary>True when the interpretation says this raw value warns; unless includeIgnored, an ignore of the disk settings silences it.</summary>
		public Task<bool> HasWarning(bool includeIgnored)
		{
			var limit = Meanings?.Attributes.FirstOrDefault(m => m.AttributeId == Native.ID)?.WarnAboveRaw;
			if (limit == null || Native.RawValue <= limit) return Task.FromResult(false);
			if (includeIgnored) return Task.FromResult(true);
			var ignored = (Settings?.SmartWarningIgnores ?? new Settings.Disk.SmartWarningIgnore[0]).Any(i => i.AttributeId == Native.ID &&
				(i.IgnoreType == IgnoreTypes.ThisValue && i.WarningValue == Native.RawValue.ToString() ||
				 i.IgnoreType == IgnoreTypes.LastRawValue && long.TryParse(i.WarningValue, out var last) && Native.RawValue <= last));
			return Task.FromResult(!ignored);
		}
	}

	[Serializable]
	public class SmartAttributeThresholdPair
	{
		public SmartAttribute Attribute { get; set; }
		public byte Threshold { get; set; }

		/// <summary>
		/// True when the normalized value is at or below the threshold (0 never fails). Unless
		/// includeIgnored, a PermanentlyIgnore of the disk settings replaces the threshold with its ThresholdValue.
		/// </summary>
		public bool IsPastThreshold(bool includeIgnored)
		{
			var threshold = Threshold;
			var ignore = includeIgnored ? null : Attribute.Settings?.SmartWarningIgnores?.FirstOrDefault(i => i.AttributeId == Attribute.Native.ID && i.IgnoreType == IgnoreTypes.PermanentlyIgnore);
			if (ignore != null) threshold = ignore.ThresholdValue;
			return threshold != 0 && Attribute.Native.Value <= threshold;
		}
	}

	[Serializable]
	public class SmartMeanings : IStorable
	{
		/// <summary>The attribute that carries the temperature; 0 when the interpretation names none.</summary>
		public byte TemperatureAttributeId { get; set; }
		public List<SmartMeaning> Attributes { get; set; } = new List<SmartMeaning>();
	}

	[Serializable]
	public class SmartMeaning
	{
		public byte AttributeId { get; set; }
		/// <summary>A raw value above this warns; null: the raw value never warns.</summary>
		public long? WarnAboveRaw { get; set; }
	}
}
