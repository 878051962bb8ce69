// Internal functions of every Scripting engine (010). DynamicScriptEngine runs this before the
// caller's declarations; AsyncScriptEngine puts it into scriptwrapper.txt as {2}.

// Turns whatever a script threw into the JSON text the host reads as the error. It never
// yields "{}", which the host takes for "no error".
function _errorJson(err) {
    var info = { message: String(err) };
    if (err !== null && typeof err === 'object') {
        if (err.name !== undefined) info.name = String(err.name);
        if (err.message !== undefined) info.message = String(err.message);
        if (err.stack !== undefined) info.stack = String(err.stack);
    }
    return JSON.stringify(info);
}

// Called by DynamicScriptEngine.CallAsync for function names ending in "Async": runs fn with
// the arguments held in the ParamArray, waits for its promise (or plain value), stores the
// value in handler.Result or reports the error, and always sets handler.Done.
function _runAsync(handler, fn, params) {
    var args = [];
    for (var i = 0; i < params.Count; i++) {
        args.push(params.Params[i]);
    }
    (async function () {
        return await fn.apply(null, args);
    })().then(function (result) {
        handler.Result = result;
    }, function (err) {
        handler.ReportError(_errorJson(err));
    }).finally(function () {
        handler.Done.Set();
    });
}
