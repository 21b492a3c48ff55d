using System.Collections.Generic;
using System.Linq;
using Kim.Common.Infrastructure.Enums;
using Kim.Extension;
using Scanner.Engine.Core;
using Scanner.Engine.Dto;
using Scanner.Engine.Dto.TestScans;
using Scheduler.Core.Enums;

namespace Scanner.Engine.Extensions
{
    public static class ScanExtensions
    {
        /// <summary>
        /// The blank types of a subject's set and the station's forms.
        /// </summary>
        public static BlankBarcodeType GetAllowedBlanks(this BlankSetType value)
        {
            var allowed = ScanRules.Mandatory(value) | ScanRules.Forms;
            switch (value)
            {
                case BlankSetType.Oms:
                    return allowed;
                case BlankSetType.Oge:
                    return allowed | BlankBarcodeType.AnswerBlankAdditional;
                default:
                    return allowed | BlankBarcodeType.AnswerBlankAdditional | BlankBarcodeType.AnswerBlankAdditional2;
            }
        }

        /// <summary>
        /// The descriptions of the blank types, comma separated.
        /// </summary>
        public static string Describe(this BlankBarcodeType types) => string.Join(", ", ScanRules.Flags(types).Select(t => t.GetDescription()));

        /// <summary>
        /// Numbers the scans in list order, from 1.
        /// </summary>
        public static List<Scan> ChangeSequence(this List<Scan> scans)
        {
            for (var i = 0; i < scans.Count; i++)
                scans[i].BlankNumber = i + 1;
            return scans;
        }

        /// <summary>
        /// Every node of the trees, each before its children.
        /// </summary>
        public static IEnumerable<TreeViewNode> GetAllNodes(this IEnumerable<TreeViewNode> roots) =>
            roots.SelectMany(n => new[] { n }.Concat(n.Children.GetAllNodes()));
    }
}
