/*
 * Connects callbacks from an unmanaged library to managed code. Each class, when constructed,
 * looks up a registration function by its export name, wraps one of its own methods in a stdcall
 * delegate, keeps that delegate in a GCHandle and passes it to the library. When the library calls
 * back, the handler stores the label text (and any limits) in public members and raises Changed
 * synchronously. It then writes the answer previously given through the Seta methods into the
 * library's buffer and returns the stored return code. A Changed handler can therefore call the
 * Seta methods and have the new values used for that same callback. The display class only relays
 * a message and returns nothing.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Text;
using System.Windows.Media.Media3D;
using SelraBex.BLL.Formatadores;
using SelraBex.Properties;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.DPOSConfig.FuncoesBackground
{
    /// <summary>
    /// Answers the library's date prompt by writing the text from SetaDataEntraData into the
    /// unmanaged buffer passed with each callback.
    /// </summary>
    internal class QuasaZoRegPDVEntraData
    {
        /// <summary>
        /// Code handed back to the library from every callback; it stays 0 until
        /// SetaRetornoEntraData is called and is not reset between callbacks.
        /// </summary>
        int RetornoPDV;
        /// <summary>
        /// Answer read after Changed has been raised, so it can be set either before the callback
        /// or inside the event handler.
        /// </summary>
        string Data;

        /// <summary>
        /// Keeps the callback delegate reachable so the garbage collector does not collect it while
        /// the library still holds the function pointer; it is freed in the finalizer.
        /// </summary>
        GCHandle gcHandleEntraData;

        /// <summary>
        /// Changed passes only the sender; subscribers read Message from that sender to get the
        /// prompt.
        /// </summary>
        public delegate void ChangedEventHandler(object sender, EventArgs e);
        /// <summary>
        /// Signature of the library's registration export. The stdcall attribute makes the callback
        /// passed to it marshal as a stdcall function pointer.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void RegPDVEntraData(pCallBackEntraData entraData);
        /// <summary>
        /// pData is a raw pointer to a buffer owned by the library, so the answer is copied in with
        /// Marshal.Copy rather than returned as a string.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate int pCallBackEntraData(StringBuilder pLabel, IntPtr pData);

        /// <summary>
        /// Holds the single delegate that wraps TEFDll_OnEntraData; it is never invoked from
        /// managed code.
        /// </summary>
        private event pCallBackEntraData OnEntraData;
        public event ChangedEventHandler Changed;

        /// <summary>
        /// Label of the current prompt, updated just before Changed fires.
        /// </summary>
        public string Message;

        public void SetaRetornoEntraData(int retorno)
        {
            RetornoPDV = retorno;
        }

        public void SetaDataEntraData(string data)
        {
            Data = data;
        }

        /// <summary>
        /// Registration happens in the constructor, so creating an instance is enough to hook the
        /// callback; DPOSInitialize must already be able to resolve the export at this point.
        /// </summary>
        public QuasaZoRegPDVEntraData()
        {
            RegPDVEntraData RegPDVEntraData = (RegPDVEntraData)DPOSInitialize.GetDelegateFromDLL("RegPDVEntraData", (typeof(RegPDVEntraData)));
            OnEntraData = new pCallBackEntraData(TEFDll_OnEntraData);
            // The handle is a normal one, not a pinned one. It only keeps the delegate alive, and
            // its Target is that same delegate, which is what gets passed on.
            gcHandleEntraData = GCHandle.Alloc(this.OnEntraData);
            RegPDVEntraData((pCallBackEntraData)gcHandleEntraData.Target);
        }

        /// <summary>
        /// Order matters: the event fires first, then Data is read, so an answer set during Changed
        /// is used immediately.
        /// </summary>
        private int TEFDll_OnEntraData(StringBuilder pLabel, IntPtr pData)
        {
            QUASAZOEntraData(pLabel.ToString());

            string varAux;
            byte[] varByte;

            // A null Data concatenates as empty, so only the terminator is written; "250324"
            // becomes seven bytes including the trailing zero.
            varAux = Data + "\0";
            varByte = new byte[(Data ?? string.Empty).Length];
            Marshal.Copy(pData, varByte, 0, varByte.Length);
            // Encoding.ASCII replaces any character outside ASCII with '?', so the byte count
            // always equals the character count.
            varByte = System.Text.Encoding.ASCII.GetBytes(varAux.ToCharArray());
            // Writes length plus one bytes starting at pData, overwriting the start of the
            // library's buffer.
            Marshal.Copy(varByte, 0, pData, varByte.Length);

            return RetornoPDV;
        }

        /// <summary>
        /// Public entry point that the callback also uses; a null message is ignored entirely,
        /// leaving Message unchanged and raising no event.
        /// </summary>
        public void QUASAZOEntraData(string mensagem)
        {
            if (mensagem != null)
            {
                this.Message = mensagem;
                OnReturn(EventArgs.Empty);
            }
        }

        /// <summary>
        /// With no subscribers nothing happens, and the callback still writes whatever answer is
        /// already stored.
        /// </summary>
        protected virtual void OnReturn(EventArgs e)
        {
            if (Changed != null)
            {
                Changed(this, e);
            }
        }

        /// <summary>
        /// Frees the handle if it is still allocated; after that the library must not call the
        /// registered pointer again.
        /// </summary>
        ~QuasaZoRegPDVEntraData()
        {
            if (gcHandleEntraData.IsAllocated)
                gcHandleEntraData.Free();
        }

    }

    /// <summary>
    /// Answers numeric prompts. Each callback carries digit-count limits and minimum and maximum
    /// values, which are exposed for the subscriber before the stored number is written back.
    /// </summary>
    internal class QuasaZoRegPDVEntraNumero
    {
        int RetornoPDV;
        /// <summary>
        /// Holds "" when "0" was given; the callback turns empty back into "0" before writing.
        /// </summary>
        string Numero;

        GCHandle gcHandleEntraNumero;

        public delegate void ChangedEventHandler(object sender, EventArgs e);
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void RegPDVEntraNumero(pCallBackEntraNumero entraNumero);
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate int pCallBackEntraNumero(StringBuilder pLabel, IntPtr pNumero, StringBuilder pNumeroMinimo, StringBuilder pNumeroMaximo,int iMinimoDigitos, int iMaximoDigitos, int iDigitosExatos);

        private event pCallBackEntraNumero OnEntraNumero;
        public event ChangedEventHandler Changed;

        /// <summary>
        /// Message and the limit properties are all set together in QUASAZOEntraNumero immediately
        /// before Changed is raised.
        /// </summary>
        public string Message { get; set; }
        public int TamanhoExato { get; set; }
        public int TamanhoMinimo { get; set; }
        public int TamanhoMaximo { get; set; }
        /// <summary>
        /// Value bounds parsed from the library's text fields, with 0m given as the default to the
        /// conversion.
        /// </summary>
        public decimal ValorMinimo { get; set; }
        public decimal ValorMaximo { get; set; }

        public void SetaRetornoEntraNumero(int retorno)
        {
            RetornoPDV = retorno;
        }

        /// <summary>
        /// "0" is stored as empty. Because the callback maps empty to "0", passing "0" or "" both
        /// end up writing "0".
        /// </summary>
        public void SetaNumeroEntraNumero(string numero)
        {

            if (numero == "0")
            {
                Numero = "";
            }
            else
            {
                Numero = numero;
            }
        }

        public QuasaZoRegPDVEntraNumero()
        {
            RegPDVEntraNumero RegPDVEntraNumero = (RegPDVEntraNumero)DPOSInitialize.GetDelegateFromDLL("RegPDVEntraNumero", (typeof(RegPDVEntraNumero)));
            OnEntraNumero = new pCallBackEntraNumero(TEFDll_OnEntraNumero);
            gcHandleEntraNumero = GCHandle.Alloc(OnEntraNumero);
            RegPDVEntraNumero((pCallBackEntraNumero)gcHandleEntraNumero.Target);
        }

        /// <summary>
        /// Parses the bounds first so subscribers see them, then raises Changed, then writes Numero
        /// clipped to the maximum digit count.
        /// </summary>
        private int TEFDll_OnEntraNumero(StringBuilder pLabel, IntPtr pNumero, StringBuilder pNumeroMinimo, StringBuilder pNumeroMaximo, int iMinimoDigitos, int iMaximoDigitos, int iDigitosExatos)
        {
            decimal varValorMinimo = Conversor.ToDecimalDef(pNumeroMinimo.ToString(), 0m);
            decimal varValorMaximo = Conversor.ToDecimalDef(pNumeroMaximo.ToString(), 0m);
            // The arguments are passed in the order the parameters are declared: minimum, maximum,
            // exact digits, then the two values.
            QUASAZOEntraNumero(pLabel.ToString(), iMinimoDigitos, iMaximoDigitos, iDigitosExatos, varValorMinimo, varValorMaximo);

            // An empty or null answer is sent as "0", so the library never receives an empty
            // numeric string from this path.
            if (string.IsNullOrEmpty(Numero))
                Numero = "0";

            string varAux;
            byte[] varByte;

            varAux = Numero;
            // A maximum of 0 or less disables clipping. Example: Numero "123456" with
            // iMaximoDigitos 4 becomes "1234", and five bytes are written.
            if (iMaximoDigitos > 0 && varAux.Length > iMaximoDigitos)
                varAux = varAux.Substring(0, iMaximoDigitos);

            varByte = new byte[varAux.Length];
            Marshal.Copy(pNumero, varByte, 0, varByte.Length);
            // The terminator is appended after clipping, so the written length is the clipped
            // length plus one.
            varByte = System.Text.Encoding.ASCII.GetBytes((varAux + "\0").ToCharArray());
            Marshal.Copy(varByte, 0, pNumero, varByte.Length);

            return RetornoPDV;
        }

        /// <summary>
        /// Stores the prompt label and all limits at once so a Changed handler reads a consistent
        /// set; nothing is stored if mensagem is null.
        /// </summary>
        public void QUASAZOEntraNumero(string mensagem, int tamanhoMinimo, int tamanhoMaximo, int tamanhoExato, decimal valorMinimo, decimal valorMaximo)
        {
            if (mensagem != null)
            {
                this.Message = mensagem;
                this.TamanhoExato = tamanhoExato;
                this.TamanhoMinimo = tamanhoMinimo;
                this.TamanhoMaximo = tamanhoMaximo;
                this.ValorMinimo = valorMinimo;
                this.ValorMaximo = valorMaximo;
                OnReturn(EventArgs.Empty);
            }
        }

        protected virtual void OnReturn(EventArgs e)
        {
            if (Changed != null)
            {
                Changed(this, e);
            }
        }

        ~QuasaZoRegPDVEntraNumero()
        {
            if (gcHandleEntraNumero.IsAllocated)
                gcHandleEntraNumero.Free();
        }

    }

    /// <summary>
    /// Answers free-text prompts. The maximum length arrives as text and is used both to inform the
    /// subscriber and to clip the stored answer.
    /// </summary>
    internal class QuasaZoRegPDVEntraString
    {
        int RetornoPDV;
        string Texto;

        GCHandle gcHandleEntraString;

        public delegate void ChangedEventHandler(object sender, EventArgs e);
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void RegPDVEntraString(pCallBackEntraString entraString);
        /// <summary>
        /// pTamanhoMaximo is a text field, not an int, so it has to be parsed in the callback.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate int pCallBackEntraString(StringBuilder pLabel, IntPtr pString, StringBuilder pTamanhoMaximo);

        private event pCallBackEntraString OnEntraString;
        public event ChangedEventHandler Changed;

        public string Message;
        /// <summary>
        /// Parsed maximum handed to subscribers; it is 15 when the library's text is not a valid
        /// integer.
        /// </summary>
        public int TamanhoMaximo;

        public void SetaRetornoEntraString(int retorno)
        {
            RetornoPDV = retorno;
        }

        public void SetaStringEntraString(string texto)
        {
            Texto = texto;
        }

        public QuasaZoRegPDVEntraString()
        {
            RegPDVEntraString RegPDVEntraString = (RegPDVEntraString)DPOSInitialize.GetDelegateFromDLL("RegPDVEntraString", (typeof(RegPDVEntraString)));
            OnEntraString = new pCallBackEntraString(TEFDll_OnEntraString);
            gcHandleEntraString = GCHandle.Alloc(OnEntraString);
            RegPDVEntraString((pCallBackEntraString)gcHandleEntraString.Target);
        }

        /// <summary>
        /// Parses the limit, raises Changed, then writes Texto clipped to that limit as
        /// null-terminated ASCII.
        /// </summary>
        private int TEFDll_OnEntraString(StringBuilder pLabel, IntPtr pString, StringBuilder pTamanhoMaximo)
        {
            int tamanhoMaximo;

            // Example: "8" gives 8, while "" or "abc" fall back to 15.
            if (!int.TryParse(pTamanhoMaximo.ToString(), out tamanhoMaximo))
                tamanhoMaximo = 15;

            QUASAZOEntraString(pLabel.ToString(), tamanhoMaximo);

            string varAux;
            byte[] varByte;

            // A null answer becomes empty, so only the terminator is written. With limit 8,
            // "ABCDEFGHIJ" is clipped to "ABCDEFGH" and nine bytes are written.
            varAux = Texto ?? string.Empty;
            if (tamanhoMaximo > 0 && varAux.Length > tamanhoMaximo)
                varAux = varAux.Substring(0, tamanhoMaximo);

            varByte = new byte[varAux.Length];
            Marshal.Copy(pString, varByte, 0, varByte.Length);
            varAux = varAux + "\0";
            varByte = System.Text.Encoding.ASCII.GetBytes((varAux.ToCharArray()));
            Marshal.Copy(varByte, 0, pString, varByte.Length);

            return RetornoPDV;
        }

        public void QUASAZOEntraString(string mensagem, int tamanhoMaximo)
        {
            if (mensagem != null)
            {
                this.Message = mensagem;
                this.TamanhoMaximo = tamanhoMaximo;
                OnReturn(EventArgs.Empty);
            }
        }

        protected virtual void OnReturn(EventArgs e)
        {
            if (Changed != null)
            {
                Changed(this, e);
            }
        }

        ~QuasaZoRegPDVEntraString()
        {
            if (gcHandleEntraString.IsAllocated)
                gcHandleEntraString.Free();
        }

    }

    /// <summary>
    /// Answers the security-code prompt. The maximum length comes as an int and clips the stored
    /// code before it is written.
    /// </summary>
    internal class QuasaZoRegPDVEntraCodigoSeguranca
    {
        int RetornoPDV;
        string CodigoSeguranca;

        GCHandle gcHandleEntraCodigoSeguranca;

        public delegate void ChangedEventHandler(object sender, EventArgs e);
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void RegPDVEntraCodigoSeguranca(pCallBackEntraCodigoSeguranca codigoSeguranca);
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate int pCallBackEntraCodigoSeguranca(StringBuilder pLabel, IntPtr pEntraCodigoSeguranca, int iTamanhoMax);

        private event pCallBackEntraCodigoSeguranca OnEntraCodigoSeguranca;
        public event ChangedEventHandler Changed;

        public string Message;
        public int TamanhoMaximo;

        public void SetaRetornoEntraCodigoSeguranca(int retorno)
        {
            RetornoPDV = retorno;
        }

        /// <summary>
        /// "0" is stored as empty. Unlike the numeric class, the callback does not map empty back,
        /// so "0" results in only a terminator being written.
        /// </summary>
        public void SetaCodigoEntraCodigoSeguranca(string codigoSeguranca)
        {
            if (codigoSeguranca == "0")
            {
                CodigoSeguranca = "";
            }
            else
            {
                CodigoSeguranca = codigoSeguranca;
            }
        }

        public QuasaZoRegPDVEntraCodigoSeguranca()
        {
            RegPDVEntraCodigoSeguranca RegPDVEntraCodigoSeguranca = (RegPDVEntraCodigoSeguranca)DPOSInitialize.GetDelegateFromDLL("RegPDVEntraCodigoSeguranca", (typeof(RegPDVEntraCodigoSeguranca)));
            OnEntraCodigoSeguranca = new pCallBackEntraCodigoSeguranca(TEFDll_OnEntraCodigoSeguranca);
            gcHandleEntraCodigoSeguranca = GCHandle.Alloc(OnEntraCodigoSeguranca);
            RegPDVEntraCodigoSeguranca((pCallBackEntraCodigoSeguranca)gcHandleEntraCodigoSeguranca.Target);
        }

        /// <summary>
        /// Raises Changed with the label and limit, then writes CodigoSeguranca, clipped when
        /// iTamanhoMax is positive, with a trailing zero byte.
        /// </summary>
        private int TEFDll_OnEntraCodigoSeguranca(StringBuilder pLabel, IntPtr pEntraCodigoSeguranca, int iTamanhoMax)
        {
            QUASAZOEntraCodigoSeguranca(pLabel.ToString(), iTamanhoMax);

            string varAux;
            byte[] varByte;

            // Null and empty both produce a single zero byte in the buffer.
            varAux = CodigoSeguranca ?? string.Empty;
            if (iTamanhoMax > 0 && varAux.Length > iTamanhoMax)
                varAux = varAux.Substring(0, iTamanhoMax);

            varByte = new byte[varAux.Length];
            Marshal.Copy(pEntraCodigoSeguranca, varByte, 0, varByte.Length);

            varAux = varAux + "\0";
            varByte = System.Text.Encoding.ASCII.GetBytes((varAux.ToCharArray()));
            Marshal.Copy(varByte, 0, pEntraCodigoSeguranca, varByte.Length);

            return RetornoPDV;
        }

        public void QUASAZOEntraCodigoSeguranca(string mensagem, int tamanhoMaximo)
        {
            if (mensagem != null)
            {
                this.Message = mensagem;
                this.TamanhoMaximo = tamanhoMaximo;
                OnReturn(EventArgs.Empty);
            }
        }

        protected virtual void OnReturn(EventArgs e)
        {
            if (Changed != null)
            {
                Changed(this, e);
            }
        }

        ~QuasaZoRegPDVEntraCodigoSeguranca()
        {
            if (gcHandleEntraCodigoSeguranca.IsAllocated)
                gcHandleEntraCodigoSeguranca.Free();
        }
    }

    /// <summary>
    /// Answers the card-number prompt with the text from SetaNumeroCartaoEntraCartao, written
    /// unclipped as null-terminated ASCII.
    /// </summary>
    internal class QuasaZoRegPDVEntraCartao
    {
        int RetornoPDV;
        string NumeroCartao;

        GCHandle gcHandleEntraCartao;

        public delegate void ChangedEventHandler(object sender, EventArgs e);
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void RegPDVEntraCartao(pCallBackEntraCartao entraCartao);
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate int pCallBackEntraCartao(StringBuilder pLabel,IntPtr pCartao);

        private event pCallBackEntraCartao OnEntraCartao;
        public event ChangedEventHandler Changed;

        public string Message;

        public void SetaRetornoEntraCartao(int retorno)
        {
            RetornoPDV = retorno;
        }

        public void SetaNumeroCartaoEntraCartao(string numeroCartao)
        {
            NumeroCartao = numeroCartao;
        }

        public QuasaZoRegPDVEntraCartao()
        {
            RegPDVEntraCartao RegPDVEntraCartao = (RegPDVEntraCartao)DPOSInitialize.GetDelegateFromDLL("RegPDVEntraCartao", (typeof(RegPDVEntraCartao)));
            // On a freshly constructed instance the event is empty, so += leaves exactly one
            // delegate, the same result as the plain assignment used in the other classes.
            OnEntraCartao += new pCallBackEntraCartao(TEFDll_OnEntraCartao);
            gcHandleEntraCartao = GCHandle.Alloc(OnEntraCartao);
            RegPDVEntraCartao((pCallBackEntraCartao)gcHandleEntraCartao.Target);
        }

        private int TEFDll_OnEntraCartao(StringBuilder pLabel, IntPtr pCartao)
        {
            QUASAZOEntraCartao(pLabel.ToString());

            string varAux;
            byte[] varByte;

            // Same path as the date prompt: null writes only the terminator, and no maximum length
            // is applied.
            varAux = NumeroCartao + "\0";
            varByte = new byte[(NumeroCartao ?? string.Empty).Length];
            Marshal.Copy(pCartao, varByte, 0, varByte.Length);
            varByte = System.Text.Encoding.ASCII.GetBytes((varAux.ToCharArray()));
            Marshal.Copy(varByte, 0, pCartao, varByte.Length);

            return RetornoPDV;
        }

        public void QUASAZOEntraCartao(string mensagem)
        {
            if (mensagem != null)
            {
                this.Message = mensagem;
                OnReturn(EventArgs.Empty);
            }
        }

        protected virtual void OnReturn(EventArgs e)
        {
            if (Changed != null)
            {
                Changed(this, e);
            }
        }

        ~QuasaZoRegPDVEntraCartao()
        {
            if (gcHandleEntraCartao.IsAllocated)
                gcHandleEntraCartao.Free();
        }

    }

    /// <summary>
    /// Answers the prompt for a scanned barcode. Here the library passes a StringBuilder, so the
    /// answer is placed in it instead of being copied to a raw pointer.
    /// </summary>
    internal class QuasaZoRegPDVEntraCodigoBarrasLido
    {
        int RetornoPDV;
        string CodigoBarrasLido;

        GCHandle gcHandleEntraCodigoBarrasLido;

        public delegate void ChangedEventHandler(object sender, EventArgs e);
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void RegPDVEntraCodigoBarrasLido(pCallBackEntraCodigoBarrasLido codigoBarrasLido);
        /// <summary>
        /// Both parameters are StringBuilders; the interop marshaller copies Campo's contents back
        /// to the native buffer after the call.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate int pCallBackEntraCodigoBarrasLido(StringBuilder Label, StringBuilder Campo);

        private event pCallBackEntraCodigoBarrasLido OnEntraCodigoBarrasLido;
        public event ChangedEventHandler Changed;

        public string Message;

        public void SetaRetornoEntraCodigoBarrasLido(int retorno)
        {
            RetornoPDV = retorno;
        }

        public void SetaCodigoEntraCodigoBarrasLido(string codigoBarras)
        {
            CodigoBarrasLido = codigoBarras;
        }

        public QuasaZoRegPDVEntraCodigoBarrasLido()
        {
            RegPDVEntraCodigoBarrasLido RegPDVEntraCodigoBarrasLido = (RegPDVEntraCodigoBarrasLido)DPOSInitialize.GetDelegateFromDLL("RegPDVEntraCodigoBarrasLido", (typeof(RegPDVEntraCodigoBarrasLido)));
            OnEntraCodigoBarrasLido += new pCallBackEntraCodigoBarrasLido(TEFDll_OnEntraCodigoBarrasLido);
            gcHandleEntraCodigoBarrasLido = GCHandle.Alloc(OnEntraCodigoBarrasLido);
            RegPDVEntraCodigoBarrasLido((pCallBackEntraCodigoBarrasLido)gcHandleEntraCodigoBarrasLido.Target);
        }

        /// <summary>
        /// Raises Changed first so a handler can set CodigoBarrasLido, then copies it into Campo.
        /// </summary>
        private int TEFDll_OnEntraCodigoBarrasLido(StringBuilder Label, StringBuilder Campo)
        {
            QUASAZOEntraCodigoBarrasLido(Label.ToString());
            // Clear discards whatever the library put in Campo. Appending a null string adds
            // nothing, so an unset code leaves Campo empty.
            Campo.Clear().Append(CodigoBarrasLido);

            return RetornoPDV;
        }

        public void QUASAZOEntraCodigoBarrasLido(string mensagem)
        {
            if (mensagem != null)
            {
                this.Message = mensagem;
                OnReturn(EventArgs.Empty);
            }
        }

        protected virtual void OnReturn(EventArgs e)
        {
            if (Changed != null)
            {
                Changed(this, e);
            }
        }

        ~QuasaZoRegPDVEntraCodigoBarrasLido()
        {
            if (gcHandleEntraCodigoBarrasLido.IsAllocated)
                gcHandleEntraCodigoBarrasLido.Free();
        }

    }

    /// <summary>
    /// Same pattern as the scanned-barcode class but registered through the RegPDVEntraCodigoBarras
    /// export, with its own stored code and return value.
    /// </summary>
    internal class QuasaZoRegPDVEntraCodigoBarras
    {
        int RetornoPDV;
        string CodigoBarras;

        GCHandle gcHandleEntraCodigoBarras;

        public delegate void ChangedEventHandler(object sender, EventArgs e);
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void RegPDVEntraCodigoBarras(pCallBackEntraCodigoBarras codigoBarras);
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate int pCallBackEntraCodigoBarras(StringBuilder Label, StringBuilder Campo);

        private event pCallBackEntraCodigoBarras OnEntraCodigoBarras;
        public event ChangedEventHandler Changed;

        public string Message;

        public void SetaRetornoEntraCodigoBarras(int retorno)
        {
            RetornoPDV = retorno;
        }

        public void SetaCodigoEntraCodigoBarras(string codigoBarras)
        {
            CodigoBarras = codigoBarras;
        }

        public QuasaZoRegPDVEntraCodigoBarras()
        {
            RegPDVEntraCodigoBarras RegPDVEntraCodigoBarras = (RegPDVEntraCodigoBarras)DPOSInitialize.GetDelegateFromDLL("RegPDVEntraCodigoBarras", (typeof(RegPDVEntraCodigoBarras)));
            OnEntraCodigoBarras += new pCallBackEntraCodigoBarras(TEFDll_OnEntraCodigoBarras);
            gcHandleEntraCodigoBarras = GCHandle.Alloc(OnEntraCodigoBarras);
            RegPDVEntraCodigoBarras((pCallBackEntraCodigoBarras)gcHandleEntraCodigoBarras.Target);
        }

        /// <summary>
        /// Raises Changed, then replaces Campo's contents with CodigoBarras; a null code leaves
        /// Campo empty.
        /// </summary>
        private int TEFDll_OnEntraCodigoBarras(StringBuilder Label, StringBuilder Campo)
        {
            QUASAZOEntraCodigoBarras(Label.ToString());
            Campo.Clear().Append(CodigoBarras);

            return RetornoPDV;
        }

        public void QUASAZOEntraCodigoBarras(string mensagem)
        {
            if (mensagem != null)
            {
                this.Message = mensagem;
                OnReturn(EventArgs.Empty);
            }
        }

        protected virtual void OnReturn(EventArgs e)
        {
            if (Changed != null)
            {
                Changed(this, e);
            }
        }

        ~QuasaZoRegPDVEntraCodigoBarras()
        {
            if (gcHandleEntraCodigoBarras.IsAllocated)
                gcHandleEntraCodigoBarras.Free();
        }

    }

    /// <summary>
    /// Answers the expiry-date prompt. A "0" answer is sent as an empty string, and the return code
    /// is forced to 0.
    /// </summary>
    internal class QuasaZoRegPDVEntraDataValidade
    {
        int RetornoPDV;
        string DataValidade;

        GCHandle gcHandleEntraDataValidade;

        public delegate void ChangedEventHandler(object sender, EventArgs e);
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void RegPDVEntraDataValidade(pCallBackEntraDataValidade dataValidade);
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate int pCallBackEntraDataValidade(StringBuilder pLabel, IntPtr pDataValidade);

        private event pCallBackEntraDataValidade OnEntraDataValidade;
        public event ChangedEventHandler Changed;

        public string Message;

        public void SetaRetornoEntraDataValidade(int retorno)
        {
            RetornoPDV = retorno;
        }

        public void SetaDataEntraDataValidade(string dataValidade)
        {
            DataValidade = dataValidade;
        }

        public QuasaZoRegPDVEntraDataValidade()
        {
            RegPDVEntraDataValidade RegPDVEntraDataValidade = (RegPDVEntraDataValidade)DPOSInitialize.GetDelegateFromDLL("RegPDVEntraDataValidade", (typeof(RegPDVEntraDataValidade)));
            OnEntraDataValidade += new pCallBackEntraDataValidade(TEFDll_OnEntraDataValidade);
            gcHandleEntraDataValidade = GCHandle.Alloc(OnEntraDataValidade);
            RegPDVEntraDataValidade((pCallBackEntraDataValidade)gcHandleEntraDataValidade.Target);
        }

        /// <summary>
        /// Raises Changed, applies the "0" rule to the stored answer, then writes it as
        /// null-terminated ASCII.
        /// </summary>
        private int TEFDll_OnEntraDataValidade(StringBuilder pLabel, IntPtr pDataValidade)
        {
            QUASAZOEntraDataValidade(pLabel.ToString());

            // The check runs after Changed, so it also applies to a "0" set during the event.
            if (DataValidade == "0")
            {
                DataValidade = "";
                // This overwrites the stored field itself. Example: after
                // SetaRetornoEntraDataValidade(5) and an answer of "0", this call returns 0, and
                // so do later calls until the return code is set again.
                RetornoPDV = 0;
            }

            string varAux;
            byte[] varByte;

            // After the rule above, a "0" answer becomes "" and only the terminator byte is
            // written.
            varAux = DataValidade + "\0";
            varByte = new byte[(DataValidade ?? string.Empty).Length];
            Marshal.Copy(pDataValidade, varByte, 0, varByte.Length);
            varByte = System.Text.Encoding.ASCII.GetBytes((varAux.ToCharArray()));
            Marshal.Copy(varByte, 0, pDataValidade, varByte.Length);

            return RetornoPDV;
        }

        public void QUASAZOEntraDataValidade(string mensagem)
        {
            if (mensagem != null)
            {
                this.Message = mensagem;
                OnReturn(EventArgs.Empty);
            }
        }

        protected virtual void OnReturn(EventArgs e)
        {
            if (Changed != null)
            {
                Changed(this, e);
            }
        }

        ~QuasaZoRegPDVEntraDataValidade()
        {
            if (gcHandleEntraDataValidade.IsAllocated)
                gcHandleEntraDataValidade.Free();
        }

    }

    /// <summary>
    /// Receives display messages from the library and forwards them through Changed. It has no
    /// answer or return code to supply.
    /// </summary>
    internal class QuasaZoRegPDVDisplayTerminal
    {
        GCHandle gcHandleDisplayTerminal;

        public delegate void ChangedEventHandler(object sender, EventArgs e);
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void RegPDVDisplayTerminal(pCallBackDisplayTerminal terminal);
        /// <summary>
        /// Returns void, so the library gets nothing back from this callback.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void pCallBackDisplayTerminal(StringBuilder Mensagem);


        private event pCallBackDisplayTerminal OnDisplayTerminal;
        public event ChangedEventHandler Changed;

        public string Message;

        public QuasaZoRegPDVDisplayTerminal()
        {
            RegPDVDisplayTerminal RegPDVDisplayTerminal = (RegPDVDisplayTerminal)DPOSInitialize.GetDelegateFromDLL("RegPDVDisplayTerminal", (typeof(RegPDVDisplayTerminal)));

            OnDisplayTerminal = new pCallBackDisplayTerminal(TEFDll_OnDisplayTerminal);
            gcHandleDisplayTerminal = GCHandle.Alloc(OnDisplayTerminal);

            RegPDVDisplayTerminal((pCallBackDisplayTerminal)gcHandleDisplayTerminal.Target);
        }

        /// <summary>
        /// Public, unlike the handlers in the other classes, but it only forwards the text to
        /// QUASAZODisplayTerminal.
        /// </summary>
        public void TEFDll_OnDisplayTerminal(StringBuilder pMensagem)
        {
            QUASAZODisplayTerminal(pMensagem.ToString());
        }

        /// <summary>
        /// Stores the message and notifies subscribers; a null message is skipped and Message keeps
        /// its previous text.
        /// </summary>
        public void QUASAZODisplayTerminal(string mensagem)
        {
            if (mensagem != null)
            {
                this.Message = mensagem;
                OnReturn(EventArgs.Empty);
            }
        }

        protected virtual void OnReturn(EventArgs e)
        {
            if (Changed != null)
            {
                Changed(this, e);
            }
        }

        /// <summary>
        /// Frees the handle if it is still allocated; after that the library must not invoke the
        /// display callback again.
        /// </summary>
        ~QuasaZoRegPDVDisplayTerminal()
        {
            if (gcHandleDisplayTerminal.IsAllocated)
                gcHandleDisplayTerminal.Free();
        }
    }
}
