/*
 * Reasons a file is refused as a DBO No.2 key; each Description holds the text shown.
 */
using System.ComponentModel;

namespace Scanner.Engine.Dto
{
    public enum Dbo2KeyLoadStatus
    {
        [Description("Файл не является ключом ДБО №2")]
        WrongFormat,

        [Description("Ключ ДБО №2 выдан для другого ППЭ")]
        WrongStation
    }
}
