# One module a service: PREFIX and handle(req) -> (status, content_type, body). See ../server.py.
