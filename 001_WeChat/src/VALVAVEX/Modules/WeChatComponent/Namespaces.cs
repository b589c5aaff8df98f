// The module's own sub-namespaces that its files import and that hold nothing.
namespace VALVAVEX.Modules.WeChatComponent.UI { }
namespace VALVAVEX.Modules.WeChatComponent.Utility.Config { }
namespace VALVAVEX.Modules.WeChatComponent.BaseBill { }
namespace VALVAVEX.Modules.WeChatComponent.Comm { }
namespace VALVAVEX.Modules.WeChatComponent.ModuleInstances { }
namespace VALVAVEX.Modules.WeChatComponent.WeChatModels { }
