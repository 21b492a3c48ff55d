/*
 * Dialog view model that shows the result of a token check, taking the certificate, token and
 * state from the "cert", "token" and "state" parameters; Commit just closes with OK.
 */
using System.Security.Cryptography.X509Certificates;
using Kim.Crypto.Interfaces.Entities;
using Prism.Services.Dialogs;
using Scanner.Engine.Dto;
using WpfUtils.Base;
using WpfUtils.Helpers;

namespace Scanner.UI.Dialogs.ViewModels
{
    public class TokenCheckResultViewModel : DialogViewModel
    {
        public override string Title => "Проверка токена ОГЭ";

        public X509Certificate2 Certificate
        {
            get => GetValue<X509Certificate2>(() => Certificate);
            set => SetValue(() => Certificate, value);
        }

        public Token Token
        {
            get => GetValue<Token>(() => Token);
            set => SetValue(() => Token, value);
        }

        public CheckTokenState State
        {
            get => GetValue<CheckTokenState>(() => State);
            set => SetValue(() => State, value);
        }

        public override void OnDialogOpened(IDialogParameters parameters)
        {
            Certificate = parameters.TryGetValue("cert", out X509Certificate2 c) ? c : null;
            Token = parameters.TryGetValue("token", out Token t) ? t : null;
            // Each value is optional: a missing certificate or token shows as null, and a missing
            // state shows as Error, so a dialog opened without parameters shows the Error state.
            State = parameters.TryGetValue("state", out CheckTokenState st) ? st : CheckTokenState.Error;
        }

        protected override void Commit()
        {
            RaiseRequestClose(new DialogResult(ButtonResult.OK));
        }
    }
}
