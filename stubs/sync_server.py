#!/usr/bin/env python3
"""Stand-in for the sync API, which can't be had here (see ../shared/SYNC-API.md and the README).

Answers the library's requests as an HTTP proxy would: the request line holds the absolute URL,
so with http_proxy=http://127.0.0.1:PORT the library's fixed development address comes here.
Every request's OAuth signature is checked as PPSAPIBase makes it; state is kept in memory.
Start: python3 stubs/sync_server.py PORT stubs/sync-data.json
"""
import base64
import hashlib
import hmac
import json
import re
import secrets
import sys
import threading
import xml.etree.ElementTree as ET
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qsl, unquote_plus, urlsplit

LISTS = ("receiving_systems", "sending_systems")
FAMILY = {"upload": "receiving_systems", "download": "sending_systems"}
DOCUMENT_FIELDS = ("id", "sendingserialno", "name", "file_path", "mime_type", "chunk_size", "file_size")


class SyncState:
    def __init__(self, data):
        self.data = data
        self.systems = {system["serialno"]: dict(system) for system in data["systems"]}
        self.cycles = {}
        self.queues = {"sync": {}, "document": {}}
        self.last_id = 0
        self.lock = threading.Lock()

    def new_id(self):
        self.last_id += 1
        return self.last_id

    def signing_key(self, headers):
        key = self.data["consumer_secret"] + "&" + self.data["token_secret"]
        cycle = self.cycles.get(headers.get("PPS-SyncCycleID", "").strip())
        if cycle and cycle["serialno"] == headers.get("PPS-SystemID", "").strip():
            key += "&" + cycle["secret"]
        return key

    def family(self, names):
        return [{"serialno": name, "name": self.systems[name]["name"]} for name in names]

    # registration and sync cycles

    def update_registration(self, s, form):
        system = self.systems.get(s)
        if not system:
            return {"success": False}
        for field in ("synclastip", "synclastpc", "synclastuser", "synclastcycle", "timezone"):
            if field in form:
                system[field] = form[field]
        return {"success": True}

    def registration(self, s):
        system = self.systems.get(s)
        if not system:
            return {}
        return {"success": True, "record": {k: v for k, v in system.items() if k not in LISTS}}

    def start_cycle(self, s, query):
        system = self.systems.get(s)
        if not system:
            return {"success": False, "message": "Error1"}
        if query.get("regfile") != system["regfile"]:
            return {"success": False, "message": "Error2"}
        for number, field in ((3, "synclastpc"), (4, "synclastuser")):
            if system.get(field) and query.get(field) != system[field]:
                return {"success": False, "message": "Error%d" % number}
        cycle_id = self.new_id()
        self.cycles[str(cycle_id)] = {"serialno": s, "secret": secrets.token_hex(16)}
        return {"success": True, "record": {"sync_cycle_id": cycle_id, "secret_key": self.cycles[str(cycle_id)]["secret"]}}

    def end_cycle(self, s, headers):
        cycle_id = headers.get("PPS-SyncCycleID", "").strip()
        if self.cycles.get(cycle_id, {}).get("serialno") != s:
            return {"success": False}
        del self.cycles[cycle_id]
        return {"success": True}

    def sync_family(self, s, action):
        system = self.systems.get(s, {})
        records = self.family(system.get(FAMILY.get(action.lower()), []))
        return {"success": True, "records": records} if records else {}

    def systems_for_sync(self, servername):
        records = [{"serialno": n} for n, system in self.systems.items() if system["servername"] == servername]
        return {"success": True, "records": records} if records else {}

    def registration_family(self, s):
        system = self.systems.get(s)
        if not system:
            return {}
        return {"success": True, "record": {"row": {name: self.family(system[name]) for name in LISTS}}}

    # transactions and documents, each queued for one receiving system

    def queue(self, kind, sender, receiver, listed, **fields):
        item_id = self.new_id()
        item = dict(fields, id=item_id, uniqueid=item_id, sendingserialno=sender, receiver=receiver,
                    listed=listed, done=False)
        self.queues[kind][str(item_id)] = item
        return item

    def upload_transaction(self, s, form):
        if s not in self.systems:
            return {"success": False}
        for receiver in self.systems[s]["receiving_systems"]:
            self.queue("sync", s, receiver, True, ppstransaction=form.get("ppstransaction", ""))
        return {"success": True}

    def listing(self, kind, s, query, fields):
        limit = int(query.get("recordlimit", "400"))
        items = [i for i in self.queues[kind].values() if i["receiver"] == s and i["listed"] and not i["done"]]
        records = [{field: item[field] for field in fields} for item in items[:limit]]
        return {"success": True, "records": records} if records else {}

    def mark(self, kind, s, sender, form, done):
        item = self.queues[kind].get(form.get("uniqueid", ""))
        if not item or not item["listed"] or (item["receiver"], item["sendingserialno"]) != (s, sender) \
                or (done and item["done"]):
            return {"success": False}
        item["done"] = done
        return {"success": True}

    def upload_document(self, s, r, form):
        if s not in self.systems or r not in self.systems:
            return {"success": False}
        root = ET.fromstring(form.get("ppstransaction", ""))
        fields = {element.tag: (element.text or "").strip() for element in root.iter() if not len(element)}
        size = int(fields.get("file_size") or 0)
        document = self.queue("document", s, r, size == 0, name=fields.get("name", ""),
                              file_path=fields.get("file_path", ""), mime_type=fields.get("mime_type", ""),
                              chunk_size=self.data["chunk_size"], file_size=size,
                              content=bytearray(size), received=bytearray(size))
        if size == 0:
            return {"success": True}
        return {"success": True, "record": {k: document[k] for k in ("id", "name", "mime_type", "chunk_size", "file_size")}}

    def document(self, doc_id, sender, receiver):
        document = self.queues["document"].get(doc_id)
        if document and (document["sendingserialno"], document["receiver"]) == (sender, receiver):
            return document
        return None

    def store_chunk(self, document, byte_range, body):
        if not document or not byte_range:
            return {"success": False}
        start, end = byte_range
        if not 0 <= start <= end <= document["file_size"] or len(body) < end - start:
            return {"success": False}
        document["content"][start:end] = body[:end - start]
        document["received"][start:end] = b"\1" * (end - start)
        return {"success": True}

    def cancel_document(self, document):
        if not document:
            return {"success": False}
        del self.queues["document"][str(document["id"])]
        return {"success": True}

    def enable_document(self, document):
        if not document or 0 in document["received"]:
            return {"success": False}
        document["listed"] = True
        return {"success": True}


def parse_range(headers, size):
    match = re.fullmatch(r"bytes=(\d+)-(\d*)", headers.get("Range", "").strip())
    if not match:
        return None
    return int(match.group(1)), int(match.group(2) or size)


class SyncHandler(BaseHTTPRequestHandler):
    protocol_version = "HTTP/1.1"
    state = None

    def do_GET(self):
        self.answer()

    do_POST = do_PUT = do_GET

    def log_message(self, *args):
        pass

    def signed(self, url, query):
        header = self.headers.get("Authorization", "")
        if not header.startswith("OAuth "):
            return False
        pairs = []
        for item in header[len("OAuth "):].split(","):
            key, _, value = item.partition("=")
            pairs.append((key.strip(), unquote_plus(value.strip().strip('"'))))
        oauth = dict(pairs)
        data = self.state.data
        if oauth.get("oauth_consumer_key") != data["consumer_token"] or oauth.get("oauth_token") != data["token"]:
            return False
        base = "&".join([self.command, "%s://%s%s" % (url.scheme, url.netloc, url.path)]
                        + ["%s=%s" % pair for pair in pairs if pair[0] != "oauth_signature"]
                        + ["%s=%s" % pair for pair in query])
        key = self.state.signing_key(self.headers)
        digest = hmac.new(key.encode("ascii", "replace"), base.encode("ascii", "replace"), hashlib.sha1).digest()
        return hmac.compare_digest(base64.b64encode(digest).decode(), oauth.get("oauth_signature", ""))

    def answer(self):
        url = urlsplit(self.path)
        body = self.rfile.read(int(self.headers.get("Content-Length") or 0))
        query = parse_qsl(url.query, keep_blank_values=True)
        with self.state.lock:
            if not self.signed(url, query):
                return self.reply(401, {"success": False, "message": "invalid signature"})
            form = dict(parse_qsl(body.decode("utf-8", "replace"), keep_blank_values=True))
            status, answer = self.route(url.path.strip("/").split("/"), dict(query), form, body)
        self.reply(status, answer)

    def route(self, parts, query, form, body):
        state, headers = self.state, self.headers
        match [self.command] + parts:
            case ["PUT", "systems", s, "registration"]:
                return 200, state.update_registration(s, form)
            case ["GET", "systems", "get-systems-for-sync"]:
                return 200, state.systems_for_sync(query.get("servername"))
            case ["GET", "systems", s, "registration"]:
                return 200, state.registration(s)
            case ["GET", "systems", s, "start-sync-cycle"]:
                return 200, state.start_cycle(s, query)
            case ["GET", "systems", s, "end-sync-cycle"]:
                return 200, state.end_cycle(s, headers)
            case ["GET", "systems", s, "sync-family-info", action]:
                return 200, state.sync_family(s, action)
            case ["POST", "systems", s, "sync", "transactions"]:
                return 200, state.upload_transaction(s, form)
            case ["GET", "systems", s, "sync", "transactions"]:
                return 200, state.listing("sync", s, query, ("uniqueid", "sendingserialno", "ppstransaction"))
            case ["GET", "systems", s, "sync", "document-transactions"]:
                return 200, state.listing("document", s, query, DOCUMENT_FIELDS)
            case ["POST", "systems", s, "sync", r, "document-transactions"]:
                return 200, state.upload_document(s, r, form)
            case ["PUT", "systems", s, "sending", sender, action] if action.endswith("-transaction"):
                verb, kind = action.split("-")[:2]
                if verb in ("update", "reassign") and kind in state.queues:
                    return 200, state.mark(kind, s, sender, form, verb == "update")
            case ["POST", "systems", s, "receiver", r, "documents", doc_id, "chunk"]:
                document = state.document(doc_id, s, r)
                return 200, state.store_chunk(document, document and parse_range(headers, document["file_size"]), body)
            case ["PUT", "systems", s, "receiver", r, "documents", doc_id, "cancel"]:
                return 200, state.cancel_document(state.document(doc_id, s, r))
            case ["PUT", "systems", s, "receiver", r, "documents", doc_id, "enable"]:
                return 200, state.enable_document(state.document(doc_id, s, r))
            case ["GET", "systems", r, "sender", sender, "documents", doc_id, "chunk"]:
                document = state.document(doc_id, sender, r)
                if document:
                    start, end = parse_range(headers, document["file_size"]) or (0, document["file_size"])
                    return 206, bytes(document["content"][start:end])
            case ["GET", "admin", "registration", s, "sync"]:
                return 200, state.registration_family(s)
        return 404, {}

    def reply(self, status, answer):
        binary = isinstance(answer, bytes)
        data = answer if binary else json.dumps(answer).encode()
        self.send_response(status)
        self.send_header("Content-Type", "application/octet-stream" if binary else "application/json")
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)


def main():
    port, data_file = int(sys.argv[1]), sys.argv[2]
    with open(data_file) as f:
        SyncHandler.state = SyncState(json.load(f))
    ThreadingHTTPServer(("127.0.0.1", port), SyncHandler).serve_forever()


if __name__ == "__main__":
    main()
