// Declarations of the todo user engine (009 UserEngine): loaded before the project's user
// script, on top of ScriptEngineFunctions.js.

// The unique-ID incrementer types of pelnevio.todoService.Common.Scripting, read on use
// (MakeIncrementerFactory(Scripting.ScriptLongIncrementer, ...)).
Object.defineProperty(globalThis, 'Scripting', {
    configurable: true,
    get: function () { return clr.pelnevio.todoService.Common.Scripting; }
});

// UserEngine.RunAsync(host, script): the script is a function expression, or the name of a
// function, taking the host object; its (awaited) return value is the result.
async function _RunTodoHostScriptAsync(host, script) {
    var fn = (0, eval)('(' + script + '\n)');
    return await fn(host);
}

// 017 custom templates: calls the view-model factory function the template names (a clean
// script name, see UserEngine.Sanitize) with the injected object, and wraps the script object
// it gives in an observable host object (Obs = ObservableScriptObject).
async function ObservableObjectFactoryAsync(name, source) {
    var model = await globalThis[name](source);
    return new Obs(model);
}

// 017 BasicDefaultValueProvider: a UniqIDFactory of the given incrementer type
// (Scripting.ScriptLongIncrementer / ScriptStringIncrementer) that starts at firstValue and
// gives each next ID from the current one through the script function nextId. A script number
// goes back to the host as an Int64 (JavaScript numbers would arrive as Int32 or Double).
function MakeIncrementerFactory(incrementerType, firstValue, nextId) {
    var factory = new incrementerType();
    factory.FirstValue = firstValue;
    factory.Incrementer = new incrementerType.IncrementerDelegate(function (currentId) {
        var next = nextId(currentId);
        return typeof next === 'number' ? _host.toInt64(next) : next;
    });
    return factory;
}
