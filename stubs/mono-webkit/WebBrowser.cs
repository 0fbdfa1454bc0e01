// Stand-in for the page engine that Mono's WebBrowser control loads when MONO_BROWSER_ENGINE=webkit
// (assembly mono-webkit, class Mono.WebKit.WebBrowser); Debian ships none. It reads a page with
// WebClient (file: and http: addresses), parses it with HtmlAgilityPack, raises LoadStarted,
// LoadCommited and LoadFinished, and answers by name the DOM calls that the control makes for the
// library's members. A click follows the element's href. It runs no script and draws nothing: every
// other member does nothing or returns null.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Activation;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using System.Runtime.Remoting.Services;
using System.Text;
using HtmlAgilityPack;
using Mono.WebBrowser;

namespace Mono.WebKit
{
    // The control creates this class by name; the attribute hands it a proxy that answers as IWebBrowser.
    [Engine]
    public class WebBrowser : ContextBoundObject { }

    class EngineAttribute : ProxyAttribute
    {
        public override MarshalByRefObject CreateInstance(Type serverType)
        {
            return (MarshalByRefObject)new Dom(new Engine(), null, null).GetTransparentProxy();
        }
    }

    class Engine
    {
        public readonly Dictionary<string, Delegate> Events = new Dictionary<string, Delegate>();
        public string Url;
        public HtmlDocument Page;

        public void Go(string url)
        {
            Raise("LoadStarted", new LoadStartedEventArgs(url, ""));
            Page = new HtmlDocument();
            Page.LoadHtml(new WebClient { Encoding = Encoding.UTF8 }.DownloadString(url));
            Url = url;
            Raise("LoadCommited", new LoadCommitedEventArgs(url));
            Raise("LoadFinished", new LoadFinishedEventArgs(url));
        }

        void Raise(string name, EventArgs e)
        {
            Delegate handler;
            if (Events.TryGetValue(name, out handler)) handler.DynamicInvoke(this, e);
        }
    }

    // One proxy answers for the engine and its navigation (no node), for a document or an element
    // (its node), and for an element collection (its list).
    class Dom : RealProxy, IRemotingTypeInfo
    {
        readonly Engine engine;
        readonly HtmlNode node;
        readonly List<HtmlNode> list;

        public Dom(Engine engine, HtmlNode node, List<HtmlNode> list) : base(typeof(MarshalByRefObject))
        {
            this.engine = engine;
            this.node = node;
            this.list = list;
        }

        public string TypeName { get; set; }

        public bool CanCastTo(Type type, object o)
        {
            return true;
        }

        public override IMessage Invoke(IMessage msg)
        {
            // The control's "new" of the class comes here first, and gets this proxy as its object.
            if (msg is IConstructionCallMessage)
                return EnterpriseServicesHelper.CreateConstructionReturnMessage((IConstructionCallMessage)msg, (MarshalByRefObject)GetTransparentProxy());
            var call = (IMethodCallMessage)msg;
            var type = ((MethodInfo)call.MethodBase).ReturnType;
            var result = Answer(call.MethodName, call.Args);
            if (result == null && type.IsValueType && type != typeof(void)) result = Activator.CreateInstance(type);
            return new ReturnMessage(result, null, 0, call.LogicalCallContext, call);
        }

        object Answer(string name, object[] args)
        {
            if (name.StartsWith("add_"))
            {
                Delegate handler;
                engine.Events.TryGetValue(name.Substring(4), out handler);
                engine.Events[name.Substring(4)] = Delegate.Combine(handler, (Delegate)args[0]);
            }
            switch (name)
            {
                case "Load": return true;
                case "get_Navigation": return GetTransparentProxy();
                case "Go": engine.Go((string)args[0]); break;
                case "get_Document": return engine.Page == null ? null : Wrap(engine.Page.DocumentNode);
                case "get_Url": return engine.Url;
                case "get_Body": return Wrap(node.Descendants("body").FirstOrDefault() ?? node);
                case "GetElementsByTagName":
                    return new Dom(engine, null, node.Descendants(((string)args[0]).ToLower()).ToList()).GetTransparentProxy();
                case "GetEnumerator": return list.Select(Wrap).GetEnumerator();
                case "get_Count": return list.Count;
                case "get_Item": return Wrap(list[(int)args[0]]);
                case "GetAttribute": return node.GetAttributeValue((string)args[0], "");
                case "get_OuterHTML": return node.OuterHtml;
                case "get_InnerHTML": return node.InnerHtml;
                case "get_InnerText": return node.InnerText;
                // The owner that an element reports is this same proxy, so its InvokeScript knows the element.
                case "get_Owner": return GetTransparentProxy();
                case "InvokeScript":
                    var href = node.GetAttributeValue("href", null);
                    if (((string)args[0]).Contains("click()") && href != null) engine.Go(new Uri(new Uri(engine.Url), href).ToString());
                    break;
            }
            return null;
        }

        object Wrap(HtmlNode element)
        {
            return new Dom(engine, element, null).GetTransparentProxy();
        }
    }
}
