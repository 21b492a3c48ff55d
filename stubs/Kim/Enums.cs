// Stand-in for the maker's Kim.* shared libraries (also spelled Evvetia.* by some callers): the enums.
// Where the two spellings name one value differently, both names carry the same value.
using System;
using System.ComponentModel;

namespace Kim.Common.Infrastructure.Enums
{
    /// <summary>What is wrong with a scanned page; Norm when nothing is.</summary>
    [Flags]
    public enum BadFormatType
    {
        Norm = 0,
        NoBarcode = 1,
        WrongSubject = 2,
        WrongAuditory = 4,
        Ignored = 8,
        Comment = 16,
        Duplicate = 32,
        WrongOrder = 64,
        ModelerChangedBitmap = 128,
        NotProcessed = 256,
        /// <summary>The faults of the scanned sequence, the ones an operator may explain with a comment.</summary>
        BadScanSequence = NoBarcode | WrongSubject | WrongAuditory | Duplicate | WrongOrder,
        /// <summary>The faults shown as errors.</summary>
        Err = BadScanSequence,
    }

    [Flags]
    public enum BlankBarcodeType
    {
        [Description("Бланк не распознан")] Bad = 1,
        [Description("Бланк регистрации")] Registration = 2,
        [Description("Бланк ответов № 1")] AnswerBlank1 = 4,
        [Description("Дополнительный бланк ответов")] AnswerBlankAdditional = 8,
        [Description("Дополнительный бланк ответов № 2")] AnswerBlankAdditional2 = 16,
        [Description("Форма с маркерами")] MarkersForm = 32,
        [Description("Расширенная форма с маркерами")] AdvancedMarkersForm = 64,
        [Description("Статистика аудитории")] AuditoryStatistics = 128,
    }

    /// <summary>The forms that the station fills in.</summary>
    public enum FormStationCodes
    {
        [Description("ведомости работ ЕГЭ")] GiaEgeWorks,
        [Description("ведомости работ ОГЭ")] GiaOgeWorks,
        [Description("ведомости тестовых работ")] GiaTestWorks,
    }

    /// <summary>Why the use of the station for an exam ended.</summary>
    public enum EndExamReason
    {
        [Description("Экзамен проведён")] Success = 1,
        [Description("Экзамен не проводился")] NotHeld = 2,
    }

    public enum NotificationState
    {
        Info,
        Warning,
        Error,
    }
}

namespace Kim.Common.Infrastructure.Enums.Common
{
    public enum BlankKind
    {
        [Description("Бланки")] Default,
        [Description("Бланки с переводом")] Translated,
    }
}

namespace Kim.Common.Configurations
{
    public enum EncryptionType
    {
        None = 0,
        Disabled = None,
        /// <summary>The one mode in which the station's token is stored and checked, under three names.</summary>
        Asymmetric = 3,
        Gost = Asymmetric,
        DigitalToken = Asymmetric,
    }
}

namespace Kim.ValidationMessage.Enums
{
    public enum CheckRuleResult
    {
        OK = 0,
        Success = OK,
        Succeed = OK,
        Successfull = OK,
        Warning = 1,
        WarningFailed = Warning,
        Error = 2,
        BreakingError = Error,
        CriticalFailed = Error,
    }
}

namespace Kim.Crypto.Interfaces.Entities
{
    public enum CheckTokenState
    {
        Success = 0,
        OK = Success,
        Ok = Success,
        Successed = Success,
        Error = 1,
        Canceled = 2,
        Closed = 3,
    }
}
