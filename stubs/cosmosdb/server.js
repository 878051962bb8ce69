// Stand-in for Azure Cosmos DB (SQL API, gateway mode) on 127.0.0.1, for tests and local runs.
// Replaces: the Cosmos DB account that 012 pelnevio.Common.DBAccess talks to through
// Microsoft.Azure.DocumentDB.Core. Databases, collections, documents, queries and UDFs are served by
// the npm package @vercel/cosmosdb-server; this front adds what the package lacks and the code uses:
//   - the query-plan answer that the SDK asks for before a query on a partitioned collection,
//   - queries scoped to the partition key the request names,
//   - stored procedures and triggers (pre-triggers on create/upsert), run in Node (vm) over the
//     package's own store with the server-side API the project's scripts call, transactional,
//   - users and permissions with resource tokens, and checking of the master-key signature and of
//     resource tokens on every request.
// Settings (environment): COSMOS_PORT (8081), COSMOS_HOST (127.0.0.1), COSMOS_KEY (base64 master key),
// COSMOS_DATABASES (comma-separated databases made at start, default "todo.service"),
// COSMOS_PAGE_SIZE (items per query page when the request sets none, 100), COSMOS_TRACE (log requests).
"use strict";
const https = require("https");
const fs = require("fs");
const path = require("path");
const vm = require("vm");
const crypto = require("crypto");

const pkgDir = path.dirname(require.resolve("@vercel/cosmosdb-server/package.json"));
const Account = require("@vercel/cosmosdb-server/lib/account").default;
const routes = require("@vercel/cosmosdb-server/lib/routes").default;
const readItems = require("@vercel/cosmosdb-server/lib/handler/_read-items").default;
const docOps = require("@vercel/cosmosdb-server/lib/handler/_document-operations");

// Resource ids as the service writes them: base64 with "-" for "/", so that they fit in a path segment.
const ResourceId = require("@vercel/cosmosdb-server/lib/account/resource-id").default;
ResourceId.toBase64String = buffer => buffer.toString("base64").replace(/\//g, "-");
ResourceId.fromBase64String = s => Buffer.from(s.replace(/-/g, "/"), "base64");

const HOST = process.env.COSMOS_HOST || "127.0.0.1";
const PORT = parseInt(process.env.COSMOS_PORT || "8081", 10);
const MASTER_KEY = process.env.COSMOS_KEY || "c3RhbmQtaW4tY29zbW9zLWRiLW1hc3Rlci1rZXktZm9yLXRlc3Rz";
const TOKEN_SECRET = crypto.randomBytes(32);
const TOKEN_SECONDS = 3600;
// page size when the request sets none (or -1), as the service's default of 100 items
const DEFAULT_PAGE = parseInt(process.env.COSMOS_PAGE_SIZE || "100", 10);

let account;

// ---------------------------------------------------------------- helpers
function readBody(req) {
  return new Promise((resolve, reject) => {
    const chunks = [];
    req.on("data", c => chunks.push(c));
    req.on("end", () => resolve(Buffer.concat(chunks).toString("utf8")));
    req.on("error", reject);
  });
}
async function readJson(req) {
  const text = await readBody(req);
  return text ? JSON.parse(text) : {};
}
function header(req, name) {
  const v = req.headers[name];
  return Array.isArray(v) ? v[0] : v;
}
function isTrue(req, name) {
  const v = header(req, name);
  return typeof v === "string" && v.toLowerCase() === "true";
}
function partitionFromHeader(req) {
  const raw = header(req, "x-ms-documentdb-partitionkey");
  if (raw === undefined) return undefined;
  const parsed = JSON.parse(raw);
  return Array.isArray(parsed) ? parsed[0] : parsed;
}
function newRid() {
  return crypto.randomBytes(8).toString("base64").replace(/\//g, "-");
}
function ts() {
  return Math.floor(Date.now() / 1000);
}
function clone(x) {
  return x === undefined ? undefined : JSON.parse(JSON.stringify(x));
}
function fail(status, code, message) {
  const e = new Error(message);
  e.status = status;
  e.code = code;
  return e;
}
function collectionOf(dbId, collId) {
  const db = account.database(dbId);
  if (!db.read()) throw fail(404, "NotFound", `Database ${dbId} does not exist`);
  const coll = db.collection(collId);
  if (!coll.read()) throw fail(404, "NotFound", `Collection ${collId} does not exist`);
  return coll;
}

// ---------------------------------------------------------------- authorization
// Master key: the SDK signs "verb\nresourceType\nresourceLink\ndate\n\n" with HMAC-SHA256.
// Resource token: issued by this server for a permission; scoped to the permission's resource.
function resourceOfPath(segs) {
  if (segs.length === 0) return { type: "", link: "" };
  if (segs.length % 2 === 0) return { type: segs[segs.length - 2], link: segs.join("/") };
  return { type: segs[segs.length - 1], link: segs.slice(0, -1).join("/") };
}
function checkAuth(req, segs) {
  const raw = header(req, "authorization");
  if (!raw) throw fail(401, "Unauthorized", "Required Header authorization is missing.");
  const auth = decodeURIComponent(raw);
  const fields = {};
  auth.split("&").forEach(p => {
    const i = p.indexOf("=");
    fields[p.slice(0, i)] = p.slice(i + 1);
  });
  if (fields.type === "master") {
    const date = (header(req, "x-ms-date") || header(req, "date") || "").toLowerCase();
    const { type, link } = resourceOfPath(segs);
    const ridLink = segs.length % 2 === 0 ? (segs[segs.length - 1] || "") : (segs[segs.length - 2] || "");
    const key = Buffer.from(MASTER_KEY, "base64");
    const ok = [link, ridLink.toLowerCase()].some(l => {
      const payload = `${req.method.toLowerCase()}\n${type.toLowerCase()}\n${l}\n${date}\n\n`;
      return crypto.createHmac("sha256", key).update(payload, "utf8").digest("base64") === fields.sig;
    });
    if (!ok) throw fail(401, "Unauthorized", "The input authorization token can't serve the request. The wrong key is being used.");
    return;
  }
  if (fields.type === "resource") {
    const perm = verifyToken(fields.sig || "");
    if (!perm) throw fail(401, "Unauthorized", "The resource token is invalid or has expired.");
    if (segs.length === 0) return; // the database account (endpoints, consistency) is open to every valid token
    if (!permissionCovers(perm, segs)) throw fail(403, "Forbidden", `The resource token does not grant access to ${segs.join("/")}.`);
    const readOnly = req.method === "GET" || (req.method === "POST" && isQuery(req));
    if (perm.permissionMode !== "All" && !readOnly) throw fail(403, "Forbidden", "The permission allows reading only.");
    return;
  }
  throw fail(401, "Unauthorized", "Unknown authorization type.");
}
function isQuery(req) {
  return isTrue(req, "x-ms-documentdb-isquery") || header(req, "content-type") === "application/query+json";
}

// ---------------------------------------------------------------- users and permissions
const users = new Map(); // dbId -> Map(userId -> { user, permissions: Map(id -> permission) })
function dbUsers(dbId) {
  const db = account.database(dbId);
  if (!db.read()) throw fail(404, "NotFound", `Database ${dbId} does not exist`);
  if (!users.has(db.read().id)) users.set(db.read().id, new Map());
  return { db: db.read(), map: users.get(db.read().id) };
}
function findUser(dbId, userId) {
  const { map } = dbUsers(dbId);
  const u = map.get(userId) || [...map.values()].find(x => x.user._rid === userId);
  if (!u) throw fail(404, "NotFound", `User ${userId} does not exist`);
  return u;
}
function signToken(permRid, expires) {
  return crypto.createHmac("sha256", TOKEN_SECRET).update(`${permRid};${expires}`).digest("base64");
}
function withToken(perm) {
  const expires = ts() + TOKEN_SECONDS;
  return { ...perm, _token: `type=resource&ver=1&sig=${perm._rid};${expires};${signToken(perm._rid, expires)}` };
}
function verifyToken(sig) {
  const [rid, expires, mac] = sig.split(";");
  if (!rid || !expires || !mac || mac !== signToken(rid, expires) || parseInt(expires, 10) < ts()) return null;
  for (const map of users.values())
    for (const u of map.values())
      for (const p of u.permissions.values()) if (p._rid === rid) return p;
  return null;
}
// a permission on a collection (given by self link or name link) covers the collection and all below
// it, whether the request names them by id or by resource id
function permissionCovers(perm, segs) {
  const target = perm.resource.replace(/^\/+|\/+$/g, "").split("/");
  const names = [];
  if (target[0] === "dbs") {
    const db = account.database(target[1]).read();
    if (!db) return false;
    names.push([db.id, db._rid]);
    if (target[2] === "colls") {
      const coll = account.database(db.id).collection(target[3]).read();
      if (!coll) return false;
      names.push([coll.id, coll._rid]);
    }
  }
  if (segs[0] !== "dbs" || !(names[0] || []).includes(segs[1])) return false;
  if (names.length > 1 && !(segs[2] === "colls" && names[1].includes(segs[3]))) return false;
  return true;
}
function userResource(db, id) {
  const rid = newRid();
  return { id, _rid: rid, _self: `${db._self}users/${rid}/`, _etag: crypto.randomUUID(), _ts: ts(), _permissions: "permissions/" };
}

// ---------------------------------------------------------------- stored procedures and triggers
const scripts = new Map(); // "<collRid>/sprocs" or "<collRid>/triggers" -> Map(id -> resource)
function scriptStore(coll, kind) {
  const key = `${coll.read()._rid}/${kind}`;
  if (!scripts.has(key)) scripts.set(key, new Map());
  return scripts.get(key);
}
// the id or rid after ".../docs/" (the package's rids are plain base64 and may hold "/")
function ridFromLink(link) {
  const s = String(link);
  const i = s.lastIndexOf("/docs/");
  return (i >= 0 ? s.slice(i + 6) : s).replace(/\/$/, "");
}

// Runs a script with the Cosmos server-side API over the collection, scoped to a partition key
// when one is given. Callbacks run after the calling function returns (as on the server), from a
// queue; on any error every change is rolled back.
function runScript(coll, body, args, partitionKey, request) {
  const docs = coll.documents;
  const inScope = d => partitionKey === undefined || docs._getPartition(d) === partitionKey;
  const snapshot = { data: new Map(docs._data), index: new Map(docs._index) };
  const queue = [];
  let responseBody;
  const later = (cb, ...a) => { if (cb) queue.push(() => cb(...a)); return true; };
  const errorOf = e => ({ number: e.conflict ? 409 : e.badRequest ? 400 : 500, message: e.message });
  const byLink = link => {
    const id = ridFromLink(link);
    const found = [...docs._data.values()].map(i => i.read()).find(d => (d._rid === id || d.id === id) && inScope(d));
    return found;
  };
  const collection = {
    getSelfLink: () => coll.read()._self,
    getAltLink: () => `dbs/${account.database(coll.read()._self.split("/")[1]).read().id}/colls/${coll.read().id}`,
    queryDocuments(link, query, options, cb) {
      if (typeof options === "function") { cb = options; options = {}; }
      const spec = typeof query === "string" ? { query } : query;
      options = options || {};
      const data = [...docs._data.values()].map(i => i.read()).filter(inScope);
      const r = docs._getQuery(spec.query).exec(data, {
        parameters: spec.parameters, udf: docs._userDefinedFunctions(),
        maxItemCount: options.pageSize > 0 ? options.pageSize : null, continuation: options.continuation || null
      });
      return later(cb, undefined, clone(r.result), { continuation: r.continuation || undefined });
    },
    readDocument(link, options, cb) {
      if (typeof options === "function") { cb = options; options = {}; }
      const d = byLink(link);
      return later(cb, d ? undefined : { number: 404, message: "Resource Not Found" }, clone(d), {});
    },
    createDocument(link, doc, options, cb) {
      if (typeof options === "function") { cb = options; options = {}; }
      doc = clone(doc);
      if (!doc.id && !(options && options.disableAutomaticIdGeneration)) doc.id = crypto.randomUUID();
      try { return later(cb, undefined, clone(docs.create(doc)), {}); } catch (e) { return later(cb, errorOf(e)); }
    },
    upsertDocument(link, doc, options, cb) {
      if (typeof options === "function") { cb = options; options = {}; }
      doc = clone(doc);
      if (!doc.id) doc.id = crypto.randomUUID();
      try { return later(cb, undefined, clone(docs.upsert(doc)), {}); } catch (e) { return later(cb, errorOf(e)); }
    },
    replaceDocument(link, doc, options, cb) {
      if (typeof options === "function") { cb = options; options = {}; }
      const original = byLink(link);
      if (!original) return later(cb, { number: 404, message: "Resource Not Found" });
      try { return later(cb, undefined, clone(docs.replace(clone(doc), original)), {}); } catch (e) { return later(cb, errorOf(e)); }
    },
    deleteDocument(link, options, cb) {
      if (typeof options === "function") { cb = options; options = {}; }
      const original = byLink(link);
      if (!original) return later(cb, { number: 404, message: "Resource Not Found" });
      docs.delete(original._rid, docs._getPartition(original));
      return later(cb, undefined, {}, {});
    }
  };
  const context = {
    getCollection: () => collection,
    getResponse: () => ({ setBody: b => { responseBody = clone(b); }, getBody: () => responseBody }),
    getRequest: () => request
  };
  const sandbox = vm.createContext({ getContext: () => context, __: collection, console });
  try {
    const fn = vm.runInContext(`(${body}\n)`, sandbox, { timeout: 5000 });
    fn.apply(undefined, args);
    while (queue.length) queue.shift()();
    return responseBody;
  } catch (e) {
    docs._data = snapshot.data;
    docs._index = snapshot.index;
    throw fail(400, "BadRequest", `Message: {"Errors":["Encountered exception while executing function. Exception = ${String(e && e.message ? e.message : e).replace(/"/g, "'")}"]}`);
  }
}

// pre-triggers named in the request header run over the new document before it is written
function runPreTriggers(req, coll, doc) {
  const names = (header(req, "x-ms-documentdb-pre-trigger-include") || "").split(",").map(s => s.trim()).filter(Boolean);
  for (const name of names) {
    const trigger = scriptStore(coll, "triggers").get(name);
    if (!trigger) throw fail(400, "BadRequest", `Trigger ${name} does not exist`);
    let current = clone(doc);
    const request = { getBody: () => current, setBody: b => { current = clone(b); }, getValue: () => current };
    runScript(coll, trigger.body, [], coll.documents._getPartition(doc), request);
    doc = current;
  }
  return doc;
}

function scriptRoutes(kind) {
  return {
    async create(req, res, p) {
      const coll = collectionOf(p.dbId, p.collId);
      const body = await readJson(req);
      if (!body.id) throw fail(400, "BadRequest", "missing id");
      const store = scriptStore(coll, kind);
      const upsert = isTrue(req, "x-ms-documentdb-is-upsert");
      if (store.has(body.id) && !upsert) throw fail(409, "Conflict", "Resource with specified id or name already exists.");
      const rid = newRid();
      const resource = { ...body, _rid: rid, _self: `${coll.read()._self}/${kind}/${rid}/`, _etag: crypto.randomUUID(), _ts: ts() };
      res.statusCode = store.has(body.id) ? 200 : 201;
      store.set(body.id, resource);
      return resource;
    },
    list(req, res, p) {
      const coll = collectionOf(p.dbId, p.collId);
      const items = [...scriptStore(coll, kind).values()];
      const name = kind === "sprocs" ? "StoredProcedures" : "Triggers";
      return { _rid: coll.read()._rid, [name]: items, _count: items.length };
    },
    read(req, res, p) {
      const s = find(kind, p);
      return s.resource;
    },
    remove(req, res, p) {
      const s = find(kind, p);
      s.store.delete(s.resource.id);
      res.statusCode = 204;
      return undefined;
    }
  };
}
function find(kind, p) {
  const coll = collectionOf(p.dbId, p.collId);
  const store = scriptStore(coll, kind);
  const resource = store.get(p.id) || [...store.values()].find(s => s._rid === p.id);
  if (!resource) throw fail(404, "NotFound", "Resource Not Found");
  return { coll, store, resource };
}
const sprocs = scriptRoutes("sprocs");
const triggers = scriptRoutes("triggers");

// ---------------------------------------------------------------- routes added by this front
const front = [
  ["POST", /^dbs\/([^/]+)\/colls\/([^/]+)\/docs$/, ["dbId", "collId"], async (req, res, p) => {
    if (isQuery(req)) return query(req, res, p);
    const hasTrigger = header(req, "x-ms-documentdb-pre-trigger-include");
    if (!hasTrigger) return undefined; // the package writes plain documents
    const coll = collectionOf(p.dbId, p.collId);
    const snapshot = { data: new Map(coll.documents._data), index: new Map(coll.documents._index) };
    let doc = await readJson(req);
    doc = runPreTriggers(req, coll, doc);
    const op = isTrue(req, "x-ms-documentdb-is-upsert")
      ? docOps.upsertOperation(coll, { partitionKey: header(req, "x-ms-documentdb-partitionkey"), resourceBody: doc })
      : docOps.createOperation(coll, { resourceBody: doc });
    if (op.statusCode >= 300) {
      coll.documents._data = snapshot.data;
      coll.documents._index = snapshot.index;
    }
    res.statusCode = op.statusCode;
    return op.body;
  }],
  // point read by id and partition key (the package's own read handler fails on nested key paths)
  ["GET", /^dbs\/([^/]+)\/colls\/([^/]+)\/docs\/([^/]+)$/, ["dbId", "collId", "docId"], (req, res, p) => {
    const coll = collectionOf(p.dbId, p.collId);
    const op = docOps.readOperation(coll, { partitionKey: header(req, "x-ms-documentdb-partitionkey"), id: p.docId });
    res.statusCode = op.statusCode;
    return op.body;
  }],
  ["POST", /^dbs\/([^/]+)\/colls\/([^/]+)\/sprocs\/([^/]+)$/, ["dbId", "collId", "id"], async (req, res, p) => {
    const s = find("sprocs", p);
    const args = await readJson(req);
    const result = runScript(s.coll, s.resource.body, Array.isArray(args) ? args : [args], partitionFromHeader(req));
    return result === undefined ? "" : result;
  }],
  ["POST", /^dbs\/([^/]+)\/colls\/([^/]+)\/sprocs$/, ["dbId", "collId"], sprocs.create],
  ["GET", /^dbs\/([^/]+)\/colls\/([^/]+)\/sprocs$/, ["dbId", "collId"], sprocs.list],
  ["GET", /^dbs\/([^/]+)\/colls\/([^/]+)\/sprocs\/([^/]+)$/, ["dbId", "collId", "id"], sprocs.read],
  ["DELETE", /^dbs\/([^/]+)\/colls\/([^/]+)\/sprocs\/([^/]+)$/, ["dbId", "collId", "id"], sprocs.remove],
  ["POST", /^dbs\/([^/]+)\/colls\/([^/]+)\/triggers$/, ["dbId", "collId"], triggers.create],
  ["GET", /^dbs\/([^/]+)\/colls\/([^/]+)\/triggers$/, ["dbId", "collId"], triggers.list],
  ["GET", /^dbs\/([^/]+)\/colls\/([^/]+)\/triggers\/([^/]+)$/, ["dbId", "collId", "id"], triggers.read],
  ["DELETE", /^dbs\/([^/]+)\/colls\/([^/]+)\/triggers\/([^/]+)$/, ["dbId", "collId", "id"], triggers.remove],
  ["POST", /^dbs\/([^/]+)\/users$/, ["dbId"], async (req, res, p) => {
    const { db, map } = dbUsers(p.dbId);
    const body = await readJson(req);
    if (!body.id) throw fail(400, "BadRequest", "missing id");
    if (map.has(body.id)) throw fail(409, "Conflict", "Resource with specified id or name already exists.");
    const u = { user: userResource(db, body.id), permissions: new Map() };
    map.set(body.id, u);
    res.statusCode = 201;
    return u.user;
  }],
  ["GET", /^dbs\/([^/]+)\/users$/, ["dbId"], (req, res, p) => {
    const { db, map } = dbUsers(p.dbId);
    const list = [...map.values()].map(u => u.user);
    return { _rid: db._rid, Users: list, _count: list.length };
  }],
  ["GET", /^dbs\/([^/]+)\/users\/([^/]+)$/, ["dbId", "userId"], (req, res, p) => findUser(p.dbId, p.userId).user],
  ["DELETE", /^dbs\/([^/]+)\/users\/([^/]+)$/, ["dbId", "userId"], (req, res, p) => {
    const u = findUser(p.dbId, p.userId);
    dbUsers(p.dbId).map.delete(u.user.id);
    res.statusCode = 204;
    return undefined;
  }],
  ["POST", /^dbs\/([^/]+)\/users\/([^/]+)\/permissions$/, ["dbId", "userId"], async (req, res, p) => {
    const u = findUser(p.dbId, p.userId);
    const body = await readJson(req);
    if (!body.id || !body.resource) throw fail(400, "BadRequest", "missing id or resource");
    if (u.permissions.has(body.id)) throw fail(409, "Conflict", "Resource with specified id or name already exists.");
    const rid = newRid();
    const perm = {
      id: body.id, permissionMode: body.permissionMode || "All", resource: body.resource,
      _rid: rid, _self: `${u.user._self}permissions/${rid}/`, _etag: crypto.randomUUID(), _ts: ts()
    };
    u.permissions.set(body.id, perm);
    res.statusCode = 201;
    return withToken(perm);
  }],
  ["GET", /^dbs\/([^/]+)\/users\/([^/]+)\/permissions$/, ["dbId", "userId"], (req, res, p) => {
    const u = findUser(p.dbId, p.userId);
    const list = [...u.permissions.values()].map(withToken);
    return { _rid: u.user._rid, Permissions: list, _count: list.length };
  }],
  ["GET", /^dbs\/([^/]+)\/users\/([^/]+)\/permissions\/([^/]+)$/, ["dbId", "userId", "id"], (req, res, p) => {
    const u = findUser(p.dbId, p.userId);
    const perm = u.permissions.get(p.id) || [...u.permissions.values()].find(x => x._rid === p.id);
    if (!perm) throw fail(404, "NotFound", "Resource Not Found");
    return withToken(perm);
  }],
  ["DELETE", /^dbs\/([^/]+)\/users\/([^/]+)\/permissions\/([^/]+)$/, ["dbId", "userId", "id"], (req, res, p) => {
    const u = findUser(p.dbId, p.userId);
    const perm = u.permissions.get(p.id) || [...u.permissions.values()].find(x => x._rid === p.id);
    if (!perm) throw fail(404, "NotFound", "Resource Not Found");
    u.permissions.delete(perm.id);
    res.statusCode = 204;
    return undefined;
  }]
];

// The SDK asks for a query plan first; the store answers every query whole over its one partition
// key range, so the plan names that one range and no client-side ordering, aggregation or paging.
function queryPlan() {
  return {
    partitionedQueryExecutionInfoVersion: 2,
    queryInfo: {
      distinctType: "None", top: null, offset: null, limit: null, orderBy: [], orderByExpressions: [],
      groupByExpressions: [], groupByAliases: [], aggregates: [], groupByAliasToAggregateType: {},
      rewrittenQuery: "", hasSelectValue: false
    },
    queryRanges: [{ min: "", max: "FF", isMinInclusive: true, isMaxInclusive: false }]
  };
}

const DISTINCT = /^\s*SELECT\s+DISTINCT\s+/i;

async function query(req, res, p) {
  const body = await readJson(req);
  if (Object.keys(req.headers).some(h => h.includes("query-plan-request") && isTrue(req, h))) return queryPlan();
  if (!body.query) throw fail(400, "BadRequest", "missing query");
  const coll = collectionOf(p.dbId, p.collId);
  const docs = coll.documents;
  const pk = partitionFromHeader(req);
  return readItems(req, res, "Documents", async ({ continuation, maxItemCount }) => {
    if (!(maxItemCount > 0)) maxItemCount = DEFAULT_PAGE;
    let data = [...docs._data.values()].map(i => i.read());
    if (pk !== undefined) data = data.filter(d => docs._getPartition(d) === pk);
    const compositeIndexes = (coll.read().indexingPolicy || {}).compositeIndexes || [];
    try {
      // The package's query engine has no DISTINCT: the query runs without it and the front drops
      // repeated rows, answering in one page.
      if (DISTINCT.test(body.query)) {
        const seen = new Set();
        const all = docs._getQuery(body.query.replace(DISTINCT, "SELECT ")).exec(data, {
          parameters: body.parameters, udf: docs._userDefinedFunctions(), compositeIndexes
        }).result;
        return { result: all.filter(r => !seen.has(JSON.stringify(r)) && seen.add(JSON.stringify(r))) };
      }
      return docs._getQuery(body.query).exec(data, {
        parameters: body.parameters, udf: docs._userDefinedFunctions(), maxItemCount, continuation, compositeIndexes
      });
    } catch (err) {
      if (err.name === "SyntaxError" || err.constructor.name === "SyntaxError") throw err;
      throw fail(400, "BadRequest", err.message);
    }
  });
}

// ---------------------------------------------------------------- request handling
function send(req, res, body) {
  if (body && body._etag) res.setHeader("etag", body._etag);
  res.setHeader("content-type", "application/json");
  res.setHeader("content-location", `https://${req.headers.host}${req.url}`);
  res.setHeader("x-ms-activity-id", crypto.randomUUID());
  res.setHeader("x-ms-request-charge", "1");
  if (res.statusCode === 204 || body === undefined) return res.end();
  res.end(typeof body === "string" && body === "" ? "" : JSON.stringify(body));
}

async function handle(req, res) {
  const pathname = new URL(req.url, "https://localhost").pathname;
  if (process.env.COSMOS_TRACE) console.log(req.method, pathname, Object.keys(req.headers).filter(h => h.includes("query-plan")).join(" "));
  const segs = pathname.replace(/^\/+|\/+$/g, "").split("/").filter(Boolean).map(s => decodeURIComponent(s));
  try {
    checkAuth(req, segs);
    const joined = segs.join("/");
    for (const [method, re, names, fn] of front) {
      if (req.method !== method) continue;
      const m = re.exec(joined);
      if (!m) continue;
      const params = {};
      names.forEach((n, i) => { params[n] = m[i + 1]; });
      const body = await fn(req, res, params);
      if (body !== undefined || res.statusCode === 204) return send(req, res, body);
      break; // handled by the package
    }
    const route = routes(req);
    if (!route) throw fail(400, "BadRequest", "no route");
    const [params, handler] = route;
    let body = await handler(account, req, res, params);
    if (res.statusCode > 399 && body && !body.message) body.message = "";
    if (req.headers["a-im"] && res.statusCode === 200) {
      if (req.headers["if-none-match"]) res.statusCode = 304;
      res.setHeader("etag", "1");
    }
    send(req, res, body);
  } catch (err) {
    if (!err.status) console.error(err);
    res.statusCode = err.status || 500;
    send(req, res, { code: err.code || "InternalServerError", message: err.message });
  }
}

const server = https.createServer({
  cert: fs.readFileSync(path.join(pkgDir, "cert.pem")),
  key: fs.readFileSync(path.join(pkgDir, "key.pem")),
  minVersion: "TLSv1"
}, (req, res) => { handle(req, res); });

server.listen(PORT, HOST, () => {
  account = new Account(HOST, PORT);
  (process.env.COSMOS_DATABASES || "todo.service").split(",").map(s => s.trim()).filter(Boolean)
    .forEach(id => { if (!account.database(id).read()) account.databases.create({ id }); });
  console.log(`cosmosdb stand-in listening on https://${HOST}:${PORT}/`);
});
